namespace VSBridgeProjectWizard
{
    partial class RemoteSettingsPanel
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this._txtPassword = new System.Windows.Forms.TextBox();
            this._txtUserName = new System.Windows.Forms.TextBox();
            this._txtHost = new System.Windows.Forms.TextBox();
            this.label9 = new System.Windows.Forms.Label();
            this.label10 = new System.Windows.Forms.Label();
            this.label11 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // _txtPassword
            // 
            this._txtPassword.Location = new System.Drawing.Point(113, 98);
            this._txtPassword.Name = "_txtPassword";
            this._txtPassword.PasswordChar = '*';
            this._txtPassword.Size = new System.Drawing.Size(228, 20);
            this._txtPassword.TabIndex = 5;
            this._txtPassword.TextChanged += new System.EventHandler(this._txtPassword_TextChanged);
            // 
            // _txtUserName
            // 
            this._txtUserName.Location = new System.Drawing.Point(113, 59);
            this._txtUserName.Name = "_txtUserName";
            this._txtUserName.Size = new System.Drawing.Size(228, 20);
            this._txtUserName.TabIndex = 3;
            this._txtUserName.TextChanged += new System.EventHandler(this._txtUserName_TextChanged);
            // 
            // _txtHost
            // 
            this._txtHost.Location = new System.Drawing.Point(113, 20);
            this._txtHost.Name = "_txtHost";
            this._txtHost.Size = new System.Drawing.Size(228, 20);
            this._txtHost.TabIndex = 1;
            this._txtHost.TextChanged += new System.EventHandler(this._txtHost_TextChanged);
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(21, 101);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(53, 13);
            this.label9.TabIndex = 4;
            this.label9.Text = "Password";
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(21, 62);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(60, 13);
            this.label10.TabIndex = 2;
            this.label10.Text = "User Name";
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(22, 23);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(69, 13);
            this.label11.TabIndex = 0;
            this.label11.Text = "Remote Host";
            // 
            // RemoteSettingsPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this._txtPassword);
            this.Controls.Add(this._txtUserName);
            this.Controls.Add(this._txtHost);
            this.Controls.Add(this.label9);
            this.Controls.Add(this.label10);
            this.Controls.Add(this.label11);
            this.Name = "RemoteSettingsPanel";
            this.Size = new System.Drawing.Size(424, 268);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.TextBox _txtPassword;
        private System.Windows.Forms.TextBox _txtUserName;
        private System.Windows.Forms.TextBox _txtHost;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.Label label11;
    }
}
