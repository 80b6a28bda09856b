/*
 * Shows the stored targets and an edit panel in one window, and checks whether an SSH connection
 * to a target works without blocking the UI. The list view and the edit panel take turns being
 * visible; their New, Edit, Saved and Back events swap them and set whether Test Connection can be
 * pressed. A test runs testConnection on a thread-pool thread through a delegate's BeginInvoke.
 * The callback sends the boolean result back to the UI thread through the SynchronizationContext
 * captured at the click. showResult then re-enables the controls and reports the result unless the
 * dialog has started closing.
 */
#region Using directives

using System;
using System.Windows.Forms;
using System.ComponentModel;

using GalveVio.VSBridgePackage.CommunicationCenter;
using GalveVio.CommunicationCenter;
using System.Threading;
using System.Runtime.Remoting.Messaging;

#endregion

namespace GalveVio.VSBridgePackage.PropertyEditors.UI
{
    public partial class TargetSettingsDialog : Form
    {
        /// <summary>
        /// Captured on the UI thread at each test click, so the pool-thread callback can post its
        /// result back to that thread.
        /// </summary>
        SynchronizationContext _uiContext;
        IAsyncResult _asyncResult;
        /// <summary>
        /// Set once closing starts, so a test that finishes afterwards re-enables the controls but
        /// shows no message box.
        /// </summary>
        private bool _isClosed;

        /// <summary>
        /// Mirrors the list's selection and is kept current by the SelectedTargetChanged handler;
        /// it is the target tested while the list is visible.
        /// </summary>
        TargetSettings _selected;

        

        public TargetSettingsDialog()
        {
            InitializeComponent();
            // Nothing is selected yet, so there is nothing to test until a selection is made or a
            // new target is started.
            _btnTestConnection.Enabled = false;
            
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // The view's Refresh override reloads the list from the stored collection, so the
            // targets appear when the dialog opens.
            _targetView.Refresh();
        }

        /// <summary>
        /// Declared so BeginInvoke can run testConnection off the UI thread and EndInvoke can
        /// return its bool.
        /// </summary>
        private delegate bool TestConnectionDelegate(TargetSettings iTestTarget);
        private bool testConnection(TargetSettings iTestTarget)
        {
            return TargetsPool.GetInstance().TestSshTarget( iTestTarget.HostNameOrIP,
                                                                iTestTarget.UserName,
                                                                iTestTarget.Password,
                                                                iTestTarget.TimeOut);
          }

        private void showResult(object state)
        {
            // The controls are re-enabled before the close check, so they never stay locked after
            // a test.
            _btnTestConnection.Enabled = _targetView.Enabled = _targetEdit.Enabled = true;
            this.Cursor = Cursors.Default;

            if (_isClosed)
                return;

            if ((bool)state)
                MessageBox.Show("Successfuly Connected", "Test Connection", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            else
                MessageBox.Show("Failed to Connect", "Test Connection", MessageBoxButtons.OK, MessageBoxIcon.Warning);

        }
        private void onTestConnectionCallBack(IAsyncResult iResult)
        {
            AsyncResult ar = (AsyncResult)iResult;
            TestConnectionDelegate del = (TestConnectionDelegate)ar.AsyncDelegate;
            // EndInvoke runs on the pool thread and yields the bool, which is boxed into Post's
            // state and unboxed in showResult on the UI thread.
            _uiContext.Post(showResult, del.EndInvoke(iResult));
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            base.OnClosing(e);
            _isClosed = true;
        }


        private void _btnTestConnection_Click_1(object sender, EventArgs e)
        {
            TestConnectionDelegate testCon = new TestConnectionDelegate(testConnection);
            // While the edit panel is shown, its unsaved field values are tested instead of the
            // selected stored target.
            TargetSettings tempTarget = _selected;
            if (!_targetView.Visible)
                tempTarget = _targetEdit.GetTempTarget();
            // A bad timeout was already reported by the edit panel; nothing is tested.
            if (tempTarget == null)
                return;


            this._uiContext = SynchronizationContext.Current;
            // All three are locked while a test runs, so no second test starts and no navigation
            // happens until showResult.
            _btnTestConnection.Enabled = _targetView.Enabled = _targetEdit.Enabled = false;

            _asyncResult = testCon.BeginInvoke(tempTarget, onTestConnectionCallBack, null);
            this.Cursor = Cursors.WaitCursor;
        }

        private void _targetView_NewTarget(object sender, EventArgs e)
        {
            // A fresh target has no selection behind it, so Test Connection is switched on here
            // for the edit panel's values.
            _targetEdit.Target = new TargetSettings();
            _btnTestConnection.Enabled = true;
            _targetView.Visible = false;
            _targetEdit.Visible = true;
        }

        private void _targetView_EditTarget(object sender, EventArgs e)
        {
            // Edit can only be clicked with a target selected, so the test button keeps the
            // enabled state the selection gave it.
            _targetEdit.Target = _selected;
            _targetView.Visible = false;
            _targetEdit.Visible = true;
        }

        private void _targetEdit_TargetSaved(object sender, EventArgs e)
        {
            // The list is reloaded first, so the saved target is already in it when it is
            // selected.
            _targetView.Refresh();
            _targetView.SelectedTarget = _targetEdit.Target;
            _targetEdit.Visible = false;
            _targetView.Visible = true;
            _btnTestConnection.Enabled = _targetView.SelectedTarget != null;
        }

        private void _targetEdit_BackClicked(object sender, EventArgs e)
        {
            _targetView.Visible = true;
            _targetEdit.Visible = false;
            _btnTestConnection.Enabled = _targetView.SelectedTarget != null;
        }

        private void _targetView_SelectedTargetChanged(object sender, EventArgs e)
        {
            _selected = _targetView.SelectedTarget;
            _btnTestConnection.Enabled = _targetView.SelectedTarget != null;
        }

        private void _btnClose_Click(object sender, EventArgs e)
        {
            this.Close();
        }
    }
}
