namespace GarriRex.Glue.GlueToVSPackage.UI
{
    partial class NewVersionAvailableForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this._btnClose = new System.Windows.Forms.Button();
            this._btnOpenInBrowser = new System.Windows.Forms.Button();
            this._lnkDownload = new System.Windows.Forms.LinkLabel();
            this._lblMessage = new System.Windows.Forms.Label();
            this._chkDoNotCheckOnStartup = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // _btnClose
            // 
            this._btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this._btnClose.Location = new System.Drawing.Point(227, 93);
            this._btnClose.Name = "_btnClose";
            this._btnClose.Size = new System.Drawing.Size(78, 22);
            this._btnClose.TabIndex = 4;
            this._btnClose.Text = "Close";
            this._btnClose.UseVisualStyleBackColor = true;
            this._btnClose.Click += new System.EventHandler(this._btnClose_Click);
            // 
            // _btnOpenInBrowser
            // 
            this._btnOpenInBrowser.Location = new System.Drawing.Point(104, 93);
            this._btnOpenInBrowser.Name = "_btnOpenInBrowser";
            this._btnOpenInBrowser.Size = new System.Drawing.Size(108, 22);
            this._btnOpenInBrowser.TabIndex = 3;
            this._btnOpenInBrowser.Text = "Open in Browser";
            this._btnOpenInBrowser.UseVisualStyleBackColor = true;
            this._btnOpenInBrowser.Click += new System.EventHandler(this._btnOpenInBrowser_Click);
            // 
            // _lnkDownload
            // 
            this._lnkDownload.AutoSize = true;
            this._lnkDownload.Location = new System.Drawing.Point(12, 45);
            this._lnkDownload.Name = "_lnkDownload";
            this._lnkDownload.Size = new System.Drawing.Size(55, 13);
            this._lnkDownload.TabIndex = 1;
            this._lnkDownload.TabStop = true;
            this._lnkDownload.Text = "linkLabel1";
            this._lnkDownload.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this._lnkDownload_LinkClicked);
            // 
            // _lblMessage
            // 
            this._lblMessage.AutoSize = true;
            this._lblMessage.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 177);
            this._lblMessage.Location = new System.Drawing.Point(12, 9);
            this._lblMessage.Name = "_lblMessage";
            this._lblMessage.Size = new System.Drawing.Size(41, 13);
            this._lblMessage.TabIndex = 0;
            this._lblMessage.Text = "label1";
            // 
            // _chkDoNotCheckOnStartup
            // 
            this._chkDoNotCheckOnStartup.AutoSize = true;
            this._chkDoNotCheckOnStartup.Location = new System.Drawing.Point(12, 70);
            this._chkDoNotCheckOnStartup.Name = "_chkDoNotCheckOnStartup";
            this._chkDoNotCheckOnStartup.Size = new System.Drawing.Size(210, 17);
            this._chkDoNotCheckOnStartup.TabIndex = 2;
            this._chkDoNotCheckOnStartup.Text = "Do not chek for new version on startup";
            this._chkDoNotCheckOnStartup.UseVisualStyleBackColor = true;
            // 
            // NewVersionAvailableForm
            // 
            this.AcceptButton = this._btnOpenInBrowser;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this._btnClose;
            this.ClientSize = new System.Drawing.Size(317, 121);
            this.Controls.Add(this._chkDoNotCheckOnStartup);
            this.Controls.Add(this._lblMessage);
            this.Controls.Add(this._lnkDownload);
            this.Controls.Add(this._btnOpenInBrowser);
            this.Controls.Add(this._btnClose);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "NewVersionAvailableForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Check for New Version";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.NewVersionAvailableForm_FormClosing);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button _btnClose;
        private System.Windows.Forms.Button _btnOpenInBrowser;
        private System.Windows.Forms.LinkLabel _lnkDownload;
        private System.Windows.Forms.Label _lblMessage;
        private System.Windows.Forms.CheckBox _chkDoNotCheckOnStartup;
    }
}
