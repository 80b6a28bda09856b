namespace VSBridgeProjectWizard
{
    partial class DebuggingPanel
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
            this._txtWorkingDir = new System.Windows.Forms.TextBox();
            this._txtCommandArgs = new System.Windows.Forms.TextBox();
            this._txtCommand = new System.Windows.Forms.TextBox();
            this.label17 = new System.Windows.Forms.Label();
            this.label18 = new System.Windows.Forms.Label();
            this.label19 = new System.Windows.Forms.Label();
            this._btnBrowseWorkingDir = new System.Windows.Forms.Button();
            this._btnCommandBrowse = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // _txtWorkingDir
            // 
            this._txtWorkingDir.Location = new System.Drawing.Point(131, 141);
            this._txtWorkingDir.Name = "_txtWorkingDir";
            this._txtWorkingDir.Size = new System.Drawing.Size(184, 20);
            this._txtWorkingDir.TabIndex = 3;
            // 
            // _txtCommandArgs
            // 
            this._txtCommandArgs.Location = new System.Drawing.Point(131, 92);
            this._txtCommandArgs.Name = "_txtCommandArgs";
            this._txtCommandArgs.Size = new System.Drawing.Size(228, 20);
            this._txtCommandArgs.TabIndex = 2;
            // 
            // _txtCommand
            // 
            this._txtCommand.Location = new System.Drawing.Point(131, 35);
            this._txtCommand.Name = "_txtCommand";
            this._txtCommand.Size = new System.Drawing.Size(184, 20);
            this._txtCommand.TabIndex = 0;
            // 
            // label17
            // 
            this.label17.AutoSize = true;
            this.label17.Location = new System.Drawing.Point(28, 148);
            this.label17.Name = "label17";
            this.label17.Size = new System.Drawing.Size(63, 13);
            this.label17.TabIndex = 4;
            this.label17.Text = "Working Dir";
            // 
            // label18
            // 
            this.label18.AutoSize = true;
            this.label18.Location = new System.Drawing.Point(28, 95);
            this.label18.Name = "label18";
            this.label18.Size = new System.Drawing.Size(78, 13);
            this.label18.TabIndex = 2;
            this.label18.Text = "Command Args";
            // 
            // label19
            // 
            this.label19.AutoSize = true;
            this.label19.Location = new System.Drawing.Point(28, 42);
            this.label19.Name = "label19";
            this.label19.Size = new System.Drawing.Size(54, 13);
            this.label19.TabIndex = 0;
            this.label19.Text = "Command";
            // 
            // _btnBrowseWorkingDir
            // 
            this._btnBrowseWorkingDir.Location = new System.Drawing.Point(321, 138);
            this._btnBrowseWorkingDir.Name = "_btnBrowseWorkingDir";
            this._btnBrowseWorkingDir.Size = new System.Drawing.Size(36, 23);
            this._btnBrowseWorkingDir.TabIndex = 4;
            this._btnBrowseWorkingDir.Text = "...";
            this._btnBrowseWorkingDir.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            this._btnBrowseWorkingDir.UseVisualStyleBackColor = true;
            this._btnBrowseWorkingDir.Click += new System.EventHandler(this._btnBrowseWorkingDir_Click);
            // 
            // _btnCommandBrowse
            // 
            this._btnCommandBrowse.Location = new System.Drawing.Point(321, 32);
            this._btnCommandBrowse.Name = "_btnCommandBrowse";
            this._btnCommandBrowse.Size = new System.Drawing.Size(36, 23);
            this._btnCommandBrowse.TabIndex = 1;
            this._btnCommandBrowse.Text = "...";
            this._btnCommandBrowse.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            this._btnCommandBrowse.UseVisualStyleBackColor = true;
            this._btnCommandBrowse.Click += new System.EventHandler(this._btnCommandBrowse_Click);
            // 
            // DebuggingPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this._btnCommandBrowse);
            this.Controls.Add(this._btnBrowseWorkingDir);
            this.Controls.Add(this._txtWorkingDir);
            this.Controls.Add(this._txtCommandArgs);
            this.Controls.Add(this._txtCommand);
            this.Controls.Add(this.label17);
            this.Controls.Add(this.label18);
            this.Controls.Add(this.label19);
            this.Name = "DebuggingPanel";
            this.Size = new System.Drawing.Size(447, 395);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.TextBox _txtWorkingDir;
        private System.Windows.Forms.TextBox _txtCommandArgs;
        private System.Windows.Forms.TextBox _txtCommand;
        private System.Windows.Forms.Label label17;
        private System.Windows.Forms.Label label18;
        private System.Windows.Forms.Label label19;
        private System.Windows.Forms.Button _btnBrowseWorkingDir;
        private System.Windows.Forms.Button _btnCommandBrowse;
    }
}
