/*
 * Holds the debug launch settings (command, arguments and working directory) in text boxes that
 * the wizard form reads and writes through properties. The two browse buttons pass the current
 * text to the form's remote browsers and store the path they return, so UserInputForm must be set
 * before either button is clicked.
 */
using System;
using System.Windows.Forms;

namespace VSBridgeProjectWizard
{
    public partial class DebuggingPanel : UserControl, IWizardPanel
    {
        public DebuggingPanel()
        {
            InitializeComponent();
        }

        #region IWizardPanel Members

        public UserInputForm UserInputForm { get; set; }

        public string Command
        {
            set { _txtCommand.Text = value; }
            get { return _txtCommand.Text; }
        }

        public string WorkingDir
        {
            set { _txtWorkingDir.Text = value; }
            get { return _txtWorkingDir.Text; }
        }

        public string CommandArgs
        {
            get { return _txtCommandArgs.Text; }
        }

        /// <summary>
        /// Accepts any input, including empty fields, so the wizard never holds the user on this
        /// step.
        /// </summary>
        public bool ValidateInputData()
        {
            return true;
        }

        #endregion

        private void _btnCommandBrowse_Click(object sender, EventArgs e)
        {
            _txtCommand.Text = this.UserInputForm.BrowseUnixFile(_txtCommand.Text);
        }

        private void _btnBrowseWorkingDir_Click(object sender, EventArgs e)
        {
            _txtWorkingDir.Text = this.UserInputForm.BrowseUnixFolder(_txtWorkingDir.Text);
        }
    }
}
