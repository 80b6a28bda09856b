/*
 * Shows one shared window with the result of an update check. The static Show stores the result,
 * fills the controls from it and shows the window without blocking. Every close, from the Close
 * button or the title bar, goes through FormClosing, which saves the checkbox to the package
 * setting. When the user closes the window, the close is cancelled and the window is hidden, so
 * the same instance can be shown again.
 */
using System;
using System.Windows.Forms;
using System.Diagnostics;

namespace GarriRex.Glue.GlueToVSPackage.UI
{
    public partial class NewVersionAvailableForm : Form
    {
        #region Form Implementation

        private const string AvailableNewVersion = "A new version of VSBridge available";
        private const string NoUpdatesAvailable = "There are no updates available";
        

        public static NewVersionAvailableForm Instance
        {
            get
            {
                return _instance;
            }
        }
        
        /// <summary>
        /// Created once, on first use of the type, and never replaced, so each Show call reuses
        /// this window.
        /// </summary>
        private static readonly NewVersionAvailableForm _instance = new NewVersionAvailableForm();

        public static void Show(CMD.AutoUpdateResult iResult)
        {
            try
            {
				// This must come before InitializeForm, which reads it.
				_instance._Result = iResult;
                _instance.InitializeForm();
                _instance.Show();
            }
            catch(Exception)
            {
            	throw;
            }
            
        }

        private CMD.AutoUpdateResult _Result;
        
        #endregion


        #region Constructors

        private NewVersionAvailableForm()
        {
            InitializeComponent();
        }

        #endregion

        #region Event Handlers

        private void InitializeForm()
        {
            // Each Show runs exactly one of the two setup methods.
            if(_Result.IsNewVersionAvailable)
            {
				InitializeComponentsOnAvailableNewVersion();
				return;
            }
            
            InitializeComponentsOnUnAvailableNewVersion();


        }

        private void InitializeComponentsOnAvailableNewVersion()
        {
            _lblMessage.Text = AvailableNewVersion;
            _lnkDownload.Visible = true;
            _lnkDownload.Text = string.Format("Download {0} version {1}.{2}.{3}.{4}",
                                              _Result.AvailableRelease.Path,
                                              _Result.AvailableRelease.Version.Major,
                                              _Result.AvailableRelease.Version.Minor,
                                              _Result.AvailableRelease.Version.Build,
                                              _Result.AvailableRelease.Version.Revision);
            // The checkbox is reloaded on each Show, so it matches the last saved choice.
            _chkDoNotCheckOnStartup.Checked = GlueToVSPackage.Default.DoNotCheckForUpdateOnStartup;
            _btnOpenInBrowser.Visible = false;

        }

        private void InitializeComponentsOnUnAvailableNewVersion()
        {
            _lblMessage.Text = NoUpdatesAvailable;
            _lnkDownload.Visible = false;
            _btnOpenInBrowser.Visible = false;
            _chkDoNotCheckOnStartup.Checked = GlueToVSPackage.Default.DoNotCheckForUpdateOnStartup;
        }

        private void NavigateToDownload()
        {
            // Only reachable through the link, which is visible only when a release is available.
            Process.Start(_Result.AvailableRelease.NavigateUrl);
        }

        private void NewVersionAvailableForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // The setting is saved on every close reason, before the cancel check.
            GlueToVSPackage.Default.DoNotCheckForUpdateOnStartup = _chkDoNotCheckOnStartup.Checked;
            if (e.CloseReason == CloseReason.UserClosing)
            {
                // Cancelling keeps the form from being disposed, so the static instance stays
                // usable. Other close reasons let it close.
                e.Cancel = true;
                Hide();
            }
        }

        private void _btnClose_Click(object sender, EventArgs e)
        {
            // This raises FormClosing with UserClosing, so the window is hidden.
            Close();
        }

        private void _btnOpenInBrowser_Click(object sender, EventArgs e)
        {
            NavigateToDownload();
            Close();
        }

        private void _lnkDownload_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            NavigateToDownload();
        }


        #endregion
    }
}
