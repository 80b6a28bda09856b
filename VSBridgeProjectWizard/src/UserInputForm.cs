/*
 * Runs a five-step wizard: each step is a user control docked into the same content area with only
 * the current one visible, and the form's public properties read and write settings straight from
 * those controls. Previous, Next and the side links all go through SetStep, which validates the
 * current step only when moving forward and then updates the header and buttons. Finish and Cancel
 * close the form with OK or Cancel as its dialog result. The browse helpers let panels pick remote
 * paths using the host and user entered on the remote settings step.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
namespace VSBridgeProjectWizard
{
    public partial class UserInputForm : Form
    {
        /// <summary>
        /// Index into _lstPanels of the visible step. It is -1 only while the constructor runs, so
        /// the first SetStep call has nothing to validate or hide.
        /// </summary>
        private int _currentStep;
        private OverViewPanel _overViewPanel;
        private ApplicationPanel _applicationPanel;
        private BuildSettingsPanel _buildSettingsPanel;
        private DebuggingPanel _debugPanel;
        private RemoteSettingsPanel _remoteSettingPanel;
        /// <summary>
        /// A panel's position in this list is its step number and must match the Tag of its side
        /// link: 0 overview, 1 remote settings, 2 application, 3 build settings, 4 debugging.
        /// </summary>
        private List<UserControl> _lstPanels;

        public UserInputForm()
        {
            InitializeComponent();

            //
            // Initialize users controls
            //
            _overViewPanel = new OverViewPanel();
            // Each panel's Text is what SetStep shows in the header label while that step is
            // current.
            _overViewPanel.Text = "Over View";

            _applicationPanel = new ApplicationPanel();
            _applicationPanel.Text = "Application";


            _buildSettingsPanel = new BuildSettingsPanel();
            _buildSettingsPanel.Text = "Build Settings";


            _debugPanel = new DebuggingPanel();
            _debugPanel.Text = "Debugging";


            _remoteSettingPanel = new RemoteSettingsPanel();
            _remoteSettingPanel.Text = "Remote Settings";


            _lstPanels = new List<UserControl>();
            _lstPanels.Add(_overViewPanel);
            _lstPanels.Add(_remoteSettingPanel);
            _lstPanels.Add(_applicationPanel);
            _lstPanels.Add(_buildSettingsPanel);
            _lstPanels.Add(_debugPanel);


            _currentStep = 0;

            // Every panel starts hidden and fills the content area. The cast throws if a listed
            // control does not implement IWizardPanel, and it gives each panel the back reference
            // it needs for the browse helpers.
            foreach (var panel in _lstPanels)
            {
                panel.Hide();

                panel2.Controls.Add(panel);
                panel.Dock = DockStyle.Fill;
                ((IWizardPanel)panel).UserInputForm = this;
            }

            // With -1 as the current step, SetStep skips validation and shows step 0
            // unconditionally.
            _currentStep = -1;
            SetStep(0);
        }

        public string DestinationDirectory
        {
            get { return _applicationPanel.DestinationDirectory; }
            set { _applicationPanel.DestinationDirectory = value; }
        }

        public string UnixSrcDir
        {
            get { return _applicationPanel.UnixSourceDir; }
        }

        public string WindowsSrcDir
        {
            get { return _applicationPanel.WindowsSourceDir; }
            set { _applicationPanel.WindowsSourceDir = value; }
        }

        public string ShareMode
        {
            // Maps the panel's number to a name: 0 gives FileSystem, while 1 and any other value
            // give SyncProject.
            get
            {
                if (_applicationPanel.ShareMode == 1)
                    return "SyncProject";

                if (_applicationPanel.ShareMode == 0)
                    return "FileSystem";

                return "SyncProject";
            }

            // Any name other than these two leaves the panel's mode unchanged.
            set
            {
                if (value == "SyncProject")
                {
                    _applicationPanel.ShareMode = 1;
                }

                if (value == "FileSystem")
                {
                    _applicationPanel.ShareMode = 0;
                }

            }
        }
        /// <summary>
        /// DefaultValue is only metadata; the value always comes from the build settings panel.
        /// </summary>
        [DefaultValue("MakeFile")]
        public string BuildType
        {
            get
            {
                return _buildSettingsPanel.BuildType;
            }
        }

        public string BuildDir
        {
            get { return _buildSettingsPanel.BuildDir; }
            set { _buildSettingsPanel.BuildDir = value; }
        }

        public string BuildRule
        {
            get { return _buildSettingsPanel.BuildRule; }
        }

        public string RebuildRule { get { return _buildSettingsPanel.RebuildRule; } }

        public string CleanRule { get { return _buildSettingsPanel.CleanRule; } }

        public string CompileCommand { get { return _buildSettingsPanel.CompileCommand; } }

        public string LinkCommand { get { return _buildSettingsPanel.LinkCommand; } }

        public string OutputPath
        {
            get { return _buildSettingsPanel.OutputPath; }
            set { _buildSettingsPanel.OutputPath = value; }
        }

        public string OutputFile
        {
            get { return _buildSettingsPanel.OutputFile; }
        }

        public string HostName
        {
            get { return _remoteSettingPanel.HostName; }
        }

        public string UserName
        {
            get { return _remoteSettingPanel.Username; }
        }

        public string Password
        {
            get
            {
                return _remoteSettingPanel.Password;
            }
        }


        public string Command
        {
            set { _debugPanel.Command = value; }
            get { return _debugPanel.Command; }
        }

        public string CommandArgs { get { return _debugPanel.CommandArgs; } }

        public string WorkingDir
        {
            set { _debugPanel.WorkingDir = value; }
            get { return _debugPanel.WorkingDir; }
        }

        /// <summary>
        /// Only a forward move (nextStep above the current index) asks the current panel to
        /// validate, and the step stays put if it refuses. Moving back never validates. Only -1 and
        /// Count wrap around, to the last step and to step 0.
        /// </summary>
        private void SetStep(int nextStep)
        {
            if (_currentStep >= 0)
            {
                IWizardPanel panel = (IWizardPanel)_lstPanels[_currentStep];

                // Example: on step 1, clicking Build Settings (3) validates step 1 first, while
                // clicking Over View (0) switches at once.
                if (_currentStep < nextStep && panel.ValidateInputData() == false)
                {
                    return;
                }

                _lstPanels[_currentStep].Visible = false;
            }

            _currentStep = nextStep;

            if (_currentStep == -1)
                _currentStep = _lstPanels.Count - 1;

            if (_currentStep == _lstPanels.Count)
                _currentStep = 0;

            _lstPanels[_currentStep].Visible = true;
            _lblCurrentPanelName.Text = _lstPanels[_currentStep].Text;
            // With five panels, Previous is off at step 0, Next is off at step 4, and Finish is
            // enabled only at step 4.
            _btnPrev.Enabled = _currentStep != 0;
            _btnNext.Enabled = _currentStep != _lstPanels.Count - 1;
            _btnFinish.Enabled = _currentStep == _lstPanels.Count - 1;
        }

        private void LinkClicked(object sender, EventArgs e)
        {
            LinkLabel link = (LinkLabel)sender;
            // The designer stores each link's target step as a string Tag such as "3", which is
            // converted to the index.
            int step = Convert.ToInt32(link.Tag);

            SetStep(step);
        }

        private void _btnNext_Click(object sender, EventArgs e)
        {
            SetStep(_currentStep + 1);
        }

        private void _btnFinish_Click(object sender, EventArgs e)
        {
            // Setting DialogResult before Close lets a ShowDialog caller see OK and then read the
            // settings through this form's properties.
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void _btnCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void _btnPrev_Click(object sender, EventArgs e)
        {
            SetStep(_currentStep - 1);
        }

        /// <summary>
        /// Opens a remote folder browser on the host and user from the remote settings step, and
        /// returns the chosen full path. If the dialog is cancelled, or if host or user name is
        /// empty (which shows an error instead), it returns text unchanged, so callers can always
        /// assign the result back. The password is passed as entered, even when empty.
        /// </summary>
        public string BrowseUnixFolder(string text)
        {
            if (!string.IsNullOrEmpty(HostName) && !string.IsNullOrEmpty(UserName))
            {

                using (GalveVio.CommunicationCenter.UI.SFtpFolderBrowserDialog folderBrowserDialog = new GalveVio.CommunicationCenter.UI.SFtpFolderBrowserDialog(HostName, UserName, Password))
                {
                    if (folderBrowserDialog.ShowDialog() == global::System.Windows.Forms.DialogResult.OK)
                    {
                        return folderBrowserDialog.FullPath;
                    }
                }
            }
            else
            {
                MessageBox.Show("Unbale connect to target", "VSBridge", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return text;
        }

        /// <summary>
        /// Same flow as BrowseUnixFolder but with the file browser dialog, and it also returns the
        /// original text unless the user confirms a selection.
        /// </summary>
        public string BrowseUnixFile(string text)
        {
            if (!string.IsNullOrEmpty(HostName) && !string.IsNullOrEmpty(UserName))
            {
                using (GalveVio.CommunicationCenter.UI.SftpFileBrowserDialog fileBrowserDialog = new GalveVio.CommunicationCenter.UI.SftpFileBrowserDialog(HostName, UserName, Password))
                {
                    if (fileBrowserDialog.ShowDialog() == global::System.Windows.Forms.DialogResult.OK)
                    {
                        return fileBrowserDialog.FullPath;
                    }
                }
            }
            else
            {
                MessageBox.Show("Unbale connect to target", "VSBridge", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return text;
        }
    }
}
