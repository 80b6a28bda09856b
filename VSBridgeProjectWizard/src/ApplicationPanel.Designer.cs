namespace VSBridgeProjectWizard
{
    partial class ApplicationPanel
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
            this._lblDestinationDir = new System.Windows.Forms.Label();
            this._txtDestinationDir = new System.Windows.Forms.TextBox();
            this._lblWindowsSrcDir = new System.Windows.Forms.Label();
            this._txtWindowsSrcDir = new System.Windows.Forms.TextBox();
            this._lblUnixSrcDir = new System.Windows.Forms.Label();
            this._txtUnixSrcDir = new System.Windows.Forms.TextBox();
            this._btnBrowseUnixSrcDir = new System.Windows.Forms.Button();
            this._lblShareMode = new System.Windows.Forms.Label();
            this._cmbShareMode = new System.Windows.Forms.ComboBox();
            this.SuspendLayout();
            // 
            // _lblDestinationDir
            // 
            this._lblDestinationDir.AutoSize = true;
            this._lblDestinationDir.Location = new System.Drawing.Point(28, 23);
            this._lblDestinationDir.Name = "_lblDestinationDir";
            this._lblDestinationDir.TabIndex = 0;
            this._lblDestinationDir.Text = "Project Folder";
            // 
            // _txtDestinationDir
            // 
            this._txtDestinationDir.Location = new System.Drawing.Point(131, 20);
            this._txtDestinationDir.Name = "_txtDestinationDir";
            this._txtDestinationDir.Size = new System.Drawing.Size(228, 20);
            this._txtDestinationDir.TabIndex = 1;
            // 
            // _lblWindowsSrcDir
            // 
            this._lblWindowsSrcDir.AutoSize = true;
            this._lblWindowsSrcDir.Location = new System.Drawing.Point(28, 63);
            this._lblWindowsSrcDir.Name = "_lblWindowsSrcDir";
            this._lblWindowsSrcDir.TabIndex = 2;
            this._lblWindowsSrcDir.Text = "Windows Source Dir";
            // 
            // _txtWindowsSrcDir
            // 
            this._txtWindowsSrcDir.Location = new System.Drawing.Point(131, 60);
            this._txtWindowsSrcDir.Name = "_txtWindowsSrcDir";
            this._txtWindowsSrcDir.Size = new System.Drawing.Size(228, 20);
            this._txtWindowsSrcDir.TabIndex = 3;
            // 
            // _lblUnixSrcDir
            // 
            this._lblUnixSrcDir.AutoSize = true;
            this._lblUnixSrcDir.Location = new System.Drawing.Point(28, 103);
            this._lblUnixSrcDir.Name = "_lblUnixSrcDir";
            this._lblUnixSrcDir.TabIndex = 4;
            this._lblUnixSrcDir.Text = "Unix Source Dir";
            // 
            // _txtUnixSrcDir
            // 
            this._txtUnixSrcDir.Location = new System.Drawing.Point(131, 100);
            this._txtUnixSrcDir.Name = "_txtUnixSrcDir";
            this._txtUnixSrcDir.Size = new System.Drawing.Size(184, 20);
            this._txtUnixSrcDir.TabIndex = 5;
            // 
            // _btnBrowseUnixSrcDir
            // 
            this._btnBrowseUnixSrcDir.Location = new System.Drawing.Point(321, 97);
            this._btnBrowseUnixSrcDir.Name = "_btnBrowseUnixSrcDir";
            this._btnBrowseUnixSrcDir.Size = new System.Drawing.Size(36, 23);
            this._btnBrowseUnixSrcDir.TabIndex = 6;
            this._btnBrowseUnixSrcDir.Text = "...";
            this._btnBrowseUnixSrcDir.UseVisualStyleBackColor = true;
            this._btnBrowseUnixSrcDir.Click += new System.EventHandler(this._btnBrowseUnixSrcDir_Click);
            // 
            // _lblShareMode
            // 
            this._lblShareMode.AutoSize = true;
            this._lblShareMode.Location = new System.Drawing.Point(28, 143);
            this._lblShareMode.Name = "_lblShareMode";
            this._lblShareMode.TabIndex = 7;
            this._lblShareMode.Text = "Share Mode";
            // 
            // _cmbShareMode
            // 
            this._cmbShareMode.Location = new System.Drawing.Point(131, 140);
            this._cmbShareMode.Name = "_cmbShareMode";
            this._cmbShareMode.Size = new System.Drawing.Size(228, 20);
            this._cmbShareMode.TabIndex = 8;
            this._cmbShareMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this._cmbShareMode.Items.AddRange(new object[] { "FileSystem", "SyncProject" });
            // 
            // ApplicationPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this._lblDestinationDir);
            this.Controls.Add(this._txtDestinationDir);
            this.Controls.Add(this._lblWindowsSrcDir);
            this.Controls.Add(this._txtWindowsSrcDir);
            this.Controls.Add(this._lblUnixSrcDir);
            this.Controls.Add(this._txtUnixSrcDir);
            this.Controls.Add(this._btnBrowseUnixSrcDir);
            this.Controls.Add(this._lblShareMode);
            this.Controls.Add(this._cmbShareMode);
            this.Name = "ApplicationPanel";
            this.Size = new System.Drawing.Size(447, 395);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Label _lblDestinationDir;
        private System.Windows.Forms.TextBox _txtDestinationDir;
        private System.Windows.Forms.Label _lblWindowsSrcDir;
        private System.Windows.Forms.TextBox _txtWindowsSrcDir;
        private System.Windows.Forms.Label _lblUnixSrcDir;
        private System.Windows.Forms.TextBox _txtUnixSrcDir;
        private System.Windows.Forms.Button _btnBrowseUnixSrcDir;
        private System.Windows.Forms.Label _lblShareMode;
        private System.Windows.Forms.ComboBox _cmbShareMode;
    }
}
