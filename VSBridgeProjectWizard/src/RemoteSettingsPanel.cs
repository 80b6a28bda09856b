/*
 * Collects the remote host, user name and password for the wizard. HostName, Username and Password
 * read the text boxes directly, while each TextChanged handler also copies the new text into the
 * matching Sftp property, so those properties stay null until the user edits that box.
 */
using System;
using System.Windows.Forms;

namespace VSBridgeProjectWizard
{
    public partial class RemoteSettingsPanel : UserControl, IWizardPanel
    {
        public RemoteSettingsPanel()
        {
            InitializeComponent();
        }

        public string HostName
        {
            get { return _txtHost.Text; }
        }

        public string Username
        {
            get { return _txtUserName.Text; }
        }

        public string Password
        {
            get { return _txtPassword.Text; }
        }

        #region IWizardPanel Members

        public bool ValidateInputData()
        {
            return true;
        }

        #endregion

        #region IWizardPanel Members

        public UserInputForm UserInputForm { get; set; }

        public string SftpUserName { get; set; }

        public string SftpHost { get; set; }

        public string SftpPassword { get; set; }


        #endregion

        /// <summary>
        /// The Sftp properties only follow the boxes one way: setting them from code does not
        /// change what the boxes show.
        /// </summary>
        private void _txtPassword_TextChanged(object sender, EventArgs e)
        {
            SftpPassword = _txtPassword.Text;
        }

        private void _txtUserName_TextChanged(object sender, EventArgs e)
        {
            SftpUserName = _txtUserName.Text;
        }

        private void _txtHost_TextChanged(object sender, EventArgs e)
        {
            SftpHost = _txtHost.Text;
        }
    }
}
