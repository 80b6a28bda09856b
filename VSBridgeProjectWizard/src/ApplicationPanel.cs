using System;
using System.Windows.Forms;

namespace VSBridgeProjectWizard
{
    /// <summary>
    /// Where the project is kept, the Windows and the Unix folder of its sources, and how they are
    /// shared (0 FileSystem, 1 SyncProject).
    /// </summary>
    public partial class ApplicationPanel : UserControl, IWizardPanel
    {
        public ApplicationPanel()
        {
            InitializeComponent();
            _cmbShareMode.SelectedIndex = 0;
        }

        #region IWizardPanel Members

        public UserInputForm UserInputForm { get; set; }

        public string DestinationDirectory
        {
            set { _txtDestinationDir.Text = value; }
            get { return _txtDestinationDir.Text; }
        }

        public string WindowsSourceDir
        {
            set { _txtWindowsSrcDir.Text = value; }
            get { return _txtWindowsSrcDir.Text; }
        }

        public string UnixSourceDir
        {
            get { return _txtUnixSrcDir.Text; }
        }

        public int ShareMode
        {
            set { _cmbShareMode.SelectedIndex = value; }
            get { return _cmbShareMode.SelectedIndex; }
        }

        /// <summary>
        /// The Windows source folder maps the target's paths back to the sources, so it is needed.
        /// </summary>
        public bool ValidateInputData()
        {
            if (String.IsNullOrEmpty(WindowsSourceDir))
            {
                MessageBox.Show("Enter the Windows source folder", "VSBridge", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            return true;
        }

        #endregion

        private void _btnBrowseUnixSrcDir_Click(object sender, EventArgs e)
        {
            _txtUnixSrcDir.Text = this.UserInputForm.BrowseUnixFolder(_txtUnixSrcDir.Text);
        }
    }
}
