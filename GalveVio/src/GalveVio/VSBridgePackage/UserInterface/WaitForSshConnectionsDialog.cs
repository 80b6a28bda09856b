/*
 * A modal dialog that polls the shared TargetsPool every 200 ms for the ready shells of one host
 * and user, and shows the ready and pending counts. It ends with OK once the ready count reaches
 * the requested count. The Cancel button or Escape ends it with Cancel. Show builds, runs and
 * disposes the dialog and returns that result.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using GalveVio.CommunicationCenter;

namespace GalveVio.VSBridgePackage.UserInterface
{
    /// <summary>
    /// Waits for the pool to hold enough ready shells for a target, showing the pending and the
    /// ready ones; it closes itself with OK once there are enough, and Cancel gives Cancel.
    /// </summary>
    public class WaitForSshConnectionsDialog : Form
    {
        private readonly string _host;
        private readonly string _user;
        private readonly int _count;
        private readonly Label _status = new Label();
        /// <summary>
        /// A WinForms timer, so Poll runs on the UI thread and can update the label.
        /// </summary>
        private readonly Timer _timer = new Timer();

        private WaitForSshConnectionsDialog(string host, string user, int count)
        {
            _host = host;
            _user = user;
            _count = count;
            Text = "Connecting to " + user + "@" + host;
            ClientSize = new Size(360, 90);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            _status.SetBounds(12, 12, 336, 36);
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            cancel.SetBounds(273, 55, 75, 23);
            Controls.Add(_status);
            Controls.Add(cancel);
            CancelButton = cancel;
            _timer.Interval = 200;
            _timer.Tick += (sender, e) => Poll();
        }

        public static DialogResult Show(string host, string user, int count)
        {
            using (var dialog = new WaitForSshConnectionsDialog(host, user, count))
            {
                return dialog.ShowDialog();
            }
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            // Polling once before the timer starts closes the dialog at once when enough shells
            // are already ready, without a 200 ms wait.
            Poll();
            _timer.Start();
        }

        private void Poll()
        {
            TargetsPool pool = TargetsPool.GetInstance();
            int ready = pool.GetAvalability(_host, _user);
            _status.Text = String.Format("Waiting for {0} connections: {1} ready, {2} pending",
                _count, ready, pool.GetPendingShells(_host, _user));
            // For example, with count 3 and 2 ready it keeps waiting. At 3 or more the timer
            // stops, and setting DialogResult closes the modal dialog.
            if (ready >= _count)
            {
                _timer.Stop();
                DialogResult = DialogResult.OK;
            }
        }
    }
}
