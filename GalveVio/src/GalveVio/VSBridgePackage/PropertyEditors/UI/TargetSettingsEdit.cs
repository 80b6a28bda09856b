/*
 * An editor for one TargetSettings in the shared TargetSettingsCollection. Assigning Target copies
 * its fields into the text boxes and remembers its current key. OK stays disabled until host, user
 * and password all hold text. Clicking OK rejects a user@host key already held by a different
 * target and rejects a timeout that is not a whole number. Otherwise it writes the text back into
 * the same Target object, re-keys it in the collection, saves the whole store and raises
 * TargetSaved. The collection must already be loaded through SolutionDir, or its lookups throw.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using GalveVio.VSBridgePackage.CommunicationCenter;

namespace GalveVio.VSBridgePackage.PropertyEditors.UI
{
    internal class TargetSettingsEdit : UserControl
    {
        private IContainer components = null;
        private Label label1;
        private TextBox _txtHostName;
        private Label label3;
        private Label label4;
        private Label label5;
        private TextBox _txtUserName;
        private TextBox _txtPassword;
        private Label label2;
        private TextBox _txtTimeOut;
        private Button _btnBack;
        private Button _btnSave;

        /// <summary>
        /// OK edits this object in place, so it must be set before OK is clicked.
        /// </summary>
        private TargetSettings _remoteTarget;
        /// <summary>
        /// Set only by a non-null Target; OK uses it to drop the stale dictionary entry.
        /// </summary>
        private string _editKey;

        public event EventHandler TargetSaved;
        public event EventHandler BackClicked;

        public TargetSettingsEdit()
        {
            // Creates every child control and wires the events; the Target setter and the Enabled
            // override both assume these fields exist.
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this._txtHostName = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this._txtUserName = new System.Windows.Forms.TextBox();
            this._txtPassword = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this._txtTimeOut = new System.Windows.Forms.TextBox();
            this._btnBack = new System.Windows.Forms.Button();
            this._btnSave = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Dock = System.Windows.Forms.DockStyle.Top;
            this.label1.Location = new System.Drawing.Point(0, 0);
            this.label1.Name = "label1";
            this.label1.Padding = new System.Windows.Forms.Padding(20, 20, 0, 0);
            this.label1.Size = new System.Drawing.Size(81, 33);
            this.label1.TabIndex = 0;
            this.label1.Text = "Host name:";
            // 
            // _txtHostName
            // 
            this._txtHostName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this._txtHostName.Location = new System.Drawing.Point(22, 36);
            this._txtHostName.Name = "_txtHostName";
            this._txtHostName.Size = new System.Drawing.Size(367, 20);
            this._txtHostName.TabIndex = 1;
            this._txtHostName.TextChanged += new System.EventHandler(this._txtRequired_TextChanged);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(19, 76);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(86, 13);
            this.label3.TabIndex = 4;
            this.label3.Text = "User credentials:";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(29, 101);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(61, 13);
            this.label4.TabIndex = 5;
            this.label4.Text = "User name:";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(29, 129);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(56, 13);
            this.label5.TabIndex = 6;
            this.label5.Text = "Password:";
            // 
            // _txtUserName
            // 
            this._txtUserName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this._txtUserName.Location = new System.Drawing.Point(96, 98);
            this._txtUserName.Name = "_txtUserName";
            this._txtUserName.Size = new System.Drawing.Size(293, 20);
            this._txtUserName.TabIndex = 7;
            this._txtUserName.TextChanged += new System.EventHandler(this._txtRequired_TextChanged);
            // 
            // _txtPassword
            // 
            this._txtPassword.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this._txtPassword.Location = new System.Drawing.Point(96, 126);
            this._txtPassword.Name = "_txtPassword";
            this._txtPassword.PasswordChar = '*';
            this._txtPassword.Size = new System.Drawing.Size(293, 20);
            this._txtPassword.TabIndex = 8;
            this._txtPassword.TextChanged += new System.EventHandler(this._txtRequired_TextChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(29, 157);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(50, 13);
            this.label2.TabIndex = 11;
            this.label2.Text = "TimeOut:";
            // 
            // _txtTimeOut
            // 
            this._txtTimeOut.Location = new System.Drawing.Point(96, 154);
            this._txtTimeOut.MaxLength = 3;
            this._txtTimeOut.Name = "_txtTimeOut";
            this._txtTimeOut.Size = new System.Drawing.Size(41, 20);
            this._txtTimeOut.TabIndex = 12;
            this._txtTimeOut.Text = "30";
            // 
            // _btnBack
            // 
            this._btnBack.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this._btnBack.Location = new System.Drawing.Point(213, 194);
            this._btnBack.Name = "_btnBack";
            this._btnBack.Size = new System.Drawing.Size(85, 26);
            this._btnBack.TabIndex = 13;
            this._btnBack.Text = "Back";
            this._btnBack.UseVisualStyleBackColor = true;
            this._btnBack.Click += new System.EventHandler(this._btnBack_Click);
            // 
            // _btnSave
            // 
            this._btnSave.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this._btnSave.Location = new System.Drawing.Point(304, 194);
            this._btnSave.Name = "_btnSave";
            this._btnSave.Size = new System.Drawing.Size(85, 26);
            this._btnSave.TabIndex = 14;
            this._btnSave.Text = "OK";
            this._btnSave.UseVisualStyleBackColor = true;
            this._btnSave.Click += new System.EventHandler(this._btnSave_Click);
            // 
            // TargetSettingsEdit
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this._btnSave);
            this.Controls.Add(this._btnBack);
            this.Controls.Add(this._txtTimeOut);
            this.Controls.Add(this.label2);
            this.Controls.Add(this._txtPassword);
            this.Controls.Add(this._txtUserName);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.label3);
            this.Controls.Add(this._txtHostName);
            this.Controls.Add(this.label1);
            this.Name = "TargetSettingsEdit";
            this.Size = new System.Drawing.Size(404, 223);
            this.VisibleChanged += new System.EventHandler(this.TargetSettingsEdit_VisibleChanged);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #region UserControl Overridden functions

        /// <summary>
        /// This hides Enabled rather than overriding it, so it only cascades to the child controls
        /// when called through a TargetSettingsEdit reference.
        /// </summary>
        public new bool Enabled
        {
            get => base.Enabled;
            set
            {
                _txtHostName.Enabled = _txtPassword.Enabled =
                _txtTimeOut.Enabled =_txtUserName.Enabled = _btnBack.Enabled = _btnSave.Enabled = value;
                base.Enabled = value;
            }
        }

        #endregion
        #region Properties

        public TargetSettings Target
        {
            get => _remoteTarget;
            set
            {
                _remoteTarget = value;
                // A null value leaves the text boxes and _editKey as they were.
                if (value != null)
                {
                    _txtHostName.Text = _remoteTarget.HostNameOrIP;
                    _txtPassword.Text = _remoteTarget.Password;
                    _txtUserName.Text = _remoteTarget.UserName;
                    _txtTimeOut.Text = _remoteTarget.TimeOut.ToString();
                    // The key is remembered before editing because it follows host and user, which
                    // the user may change.
                    _editKey = _remoteTarget.ToString();
                }
            }
        }

        #endregion
        #region Event handlers

        /// <summary>
        /// Step Back from properties editor
        /// </summary>
        /// <param name="sender">Sender, this reference</param>
        /// <param name="e">No arguments</param>
        private void _btnBack_Click(object sender, EventArgs e)
        {
            if (BackClicked != null)
            {
                BackClicked(this, e);
            }
        }

        /// <summary>
        /// Null when the timeout box holds no whole number; that is reported to the user.
        /// </summary>
        public TargetSettings GetTempTarget()
        {
            // MaxLength caps the value at three digits.
            int timeOut;
            // The store is left untouched. For example, timeout text "abc" shows the error and
            // returns null, while "45" yields a new target with timeout 45.
            if (!ReadTimeOut(out timeOut))
                return null;
            return new TargetSettings(_txtHostName.Text, _txtUserName.Text, _txtPassword.Text, timeOut);
        }

        /// <summary>
        /// Empty or non-numeric timeout text is shown as an error and gives false.
        /// </summary>
        private bool ReadTimeOut(out int timeOut)
        {
            // Three characters still allow a sign, so "-12" parses to -12 and is accepted.
            if (int.TryParse(_txtTimeOut.Text, out timeOut))
                return true;
            MessageBox.Show("TimeOut must be a number", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            return false;
        }

        /// <summary>
        /// Runs on each change to the three required boxes and whenever visibility changes, so a
        /// freshly shown editor reflects the text that Target filled in.
        /// </summary>
        private void RefreshOkBtnState()
        {
            // The timeout is not checked here, and whitespace-only text counts as filled in.
            _btnSave.Enabled = _txtHostName.Text.Length > 0 && _txtPassword.Text.Length > 0 && _txtUserName.Text.Length > 0;
        }

        private void _btnSave_Click(object sender, EventArgs e)
        {
            // Only this lookup key is trimmed. For example, " bob " and "host1 " give "bob@host1".
            // The fields written below keep the untrimmed text.
            var machineName = _txtHostName.Text.Trim();
            var userName = _txtUserName.Text.Trim();
            var key = $"{userName}@{machineName}";

            // Comparing references lets the target being edited keep its own key. A clash is only
            // detected if TargetSettings.ToString yields this same user@host text.
            if (TargetSettingsCollection.Instance.ContainsKey(key) && TargetSettingsCollection.Instance[key] != _remoteTarget)
            {
                string errMsg = $"Target '{key}' already exists";
                MessageBox.Show(errMsg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            // The timeout is read before anything is written, so a bad one leaves the target as it was.
            int timeOut;
            if (!ReadTimeOut(out timeOut))
                return;

            // These writes change the object the store may already hold, before it is re-keyed.
            Target.HostNameOrIP = _txtHostName.Text;
            Target.UserName = _txtUserName.Text;
            Target.Password = _txtPassword.Text;
            Target.TimeOut = timeOut;

            // Update the key if key already exists
            if (!string.IsNullOrEmpty(_editKey))
            {
                // Drop the entry under the old key, so that the Add below re-keys the target from
                // its updated host and user.
                TargetSettingsCollection.Instance.Remove(_editKey);               
            }

            // Add the target after all updates are done
            if (!TargetSettingsCollection.Instance.Values.Contains(Target))
            {
                // After the Remove above, an edited target is missing here and is re-added under
                // its new ToString key. A brand-new target is added the same way. Add throws if a
                // different target already has that key.
                TargetSettingsCollection.Instance.Add(Target);
            } 

            // Rewrites the entire encrypted file. TargetSaved is raised only after Save returns
            // without throwing.
            TargetSettingsCollection.Instance.Save();
            TargetSaved?.Invoke(this, e);
        }

        #endregion

        private void _txtRequired_TextChanged(object sender, EventArgs e)
        {
            RefreshOkBtnState();
        }

        private void TargetSettingsEdit_VisibleChanged(object sender, EventArgs e)
        {
            RefreshOkBtnState();
        }
    }
}
