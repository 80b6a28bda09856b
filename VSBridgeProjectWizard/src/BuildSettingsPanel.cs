/*
 * Collects how and where the program is built on the target as plain text, exposing each field as
 * a string property for the wizard to read, while the build folder and output path can also be
 * filled in from outside. Each browse button passes the box's current text to the owning
 * UserInputForm and writes back whatever path it returns, so UserInputForm must be set before any
 * browse button is clicked.
 */
using System;
using System.Windows.Forms;

namespace VSBridgeProjectWizard
{
    /// <summary>
    /// How and where the program is built on the target.
    /// </summary>
    public partial class BuildSettingsPanel : UserControl, IWizardPanel
    {
        public BuildSettingsPanel()
        {
            InitializeComponent();
            // The combo box is a drop-down list holding only "MakeFile", so index 0 selects that
            // entry and BuildType starts out non-empty.
            _cmbBuildType.SelectedIndex = 0;
        }

        #region IWizardPanel Members

        public UserInputForm UserInputForm { get; set; }

        public string BuildType
        {
            get { return _cmbBuildType.Text; }
        }

        public string BuildDir
        {
            set { _txtBuildDir.Text = value; }
            get { return _txtBuildDir.Text; }
        }

        public string OutputPath
        {
            set { _txtOutputPath.Text = value; }
            get { return _txtOutputPath.Text; }
        }

        public string BuildRule
        {
            get { return _txtBuildRule.Text; }
        }

        public string RebuildRule
        {
            get { return _txtRebuildRule.Text; }
        }

        public string CleanRule
        {
            get { return _txtCleanRule.Text; }
        }

        public string CompileCommand
        {
            get { return _txtCompileCommand.Text; }
        }

        public string LinkCommand
        {
            get { return _txtLinkCommand.Text; }
        }

        public string OutputFile
        {
            get { return _txtOutputFile.Text; }
        }

        /// <summary>
        /// No field is checked here, so blank rules, commands or paths never stop the wizard from
        /// moving on.
        /// </summary>
        public bool ValidateInputData()
        {
            return true;
        }

        #endregion

        private void _btnBrowseBuildDir_Click(object sender, EventArgs e)
        {
            _txtBuildDir.Text = this.UserInputForm.BrowseUnixFolder(_txtBuildDir.Text);
        }

        private void _btnBrowseOutputPath_Click(object sender, EventArgs e)
        {
            _txtOutputPath.Text = this.UserInputForm.BrowseUnixFolder(_txtOutputPath.Text);
        }

        private void _btnBrowseOutputFile_Click(object sender, EventArgs e)
        {
            // Unlike the two folder buttons, this one asks the form for a Unix file rather than a
            // folder.
            _txtOutputFile.Text = this.UserInputForm.BrowseUnixFile(_txtOutputFile.Text);
        }
    }
}
