namespace VSBridgeProjectWizard
{
    partial class BuildSettingsPanel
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
            this._lblBuildType = new System.Windows.Forms.Label();
            this._cmbBuildType = new System.Windows.Forms.ComboBox();
            this._lblBuildDir = new System.Windows.Forms.Label();
            this._txtBuildDir = new System.Windows.Forms.TextBox();
            this._btnBrowseBuildDir = new System.Windows.Forms.Button();
            this._lblBuildRule = new System.Windows.Forms.Label();
            this._txtBuildRule = new System.Windows.Forms.TextBox();
            this._lblRebuildRule = new System.Windows.Forms.Label();
            this._txtRebuildRule = new System.Windows.Forms.TextBox();
            this._lblCleanRule = new System.Windows.Forms.Label();
            this._txtCleanRule = new System.Windows.Forms.TextBox();
            this._lblCompileCommand = new System.Windows.Forms.Label();
            this._txtCompileCommand = new System.Windows.Forms.TextBox();
            this._lblLinkCommand = new System.Windows.Forms.Label();
            this._txtLinkCommand = new System.Windows.Forms.TextBox();
            this._lblOutputPath = new System.Windows.Forms.Label();
            this._txtOutputPath = new System.Windows.Forms.TextBox();
            this._btnBrowseOutputPath = new System.Windows.Forms.Button();
            this._lblOutputFile = new System.Windows.Forms.Label();
            this._txtOutputFile = new System.Windows.Forms.TextBox();
            this._btnBrowseOutputFile = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // _lblBuildType
            // 
            this._lblBuildType.AutoSize = true;
            this._lblBuildType.Location = new System.Drawing.Point(28, 23);
            this._lblBuildType.Name = "_lblBuildType";
            this._lblBuildType.TabIndex = 0;
            this._lblBuildType.Text = "Build Type";
            // 
            // _cmbBuildType
            // 
            this._cmbBuildType.Location = new System.Drawing.Point(131, 20);
            this._cmbBuildType.Name = "_cmbBuildType";
            this._cmbBuildType.Size = new System.Drawing.Size(228, 20);
            this._cmbBuildType.TabIndex = 1;
            this._cmbBuildType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this._cmbBuildType.Items.AddRange(new object[] { "MakeFile" });
            // 
            // _lblBuildDir
            // 
            this._lblBuildDir.AutoSize = true;
            this._lblBuildDir.Location = new System.Drawing.Point(28, 59);
            this._lblBuildDir.Name = "_lblBuildDir";
            this._lblBuildDir.TabIndex = 2;
            this._lblBuildDir.Text = "Build Dir";
            // 
            // _txtBuildDir
            // 
            this._txtBuildDir.Location = new System.Drawing.Point(131, 56);
            this._txtBuildDir.Name = "_txtBuildDir";
            this._txtBuildDir.Size = new System.Drawing.Size(184, 20);
            this._txtBuildDir.TabIndex = 3;
            // 
            // _btnBrowseBuildDir
            // 
            this._btnBrowseBuildDir.Location = new System.Drawing.Point(321, 53);
            this._btnBrowseBuildDir.Name = "_btnBrowseBuildDir";
            this._btnBrowseBuildDir.Size = new System.Drawing.Size(36, 23);
            this._btnBrowseBuildDir.TabIndex = 4;
            this._btnBrowseBuildDir.Text = "...";
            this._btnBrowseBuildDir.UseVisualStyleBackColor = true;
            this._btnBrowseBuildDir.Click += new System.EventHandler(this._btnBrowseBuildDir_Click);
            // 
            // _lblBuildRule
            // 
            this._lblBuildRule.AutoSize = true;
            this._lblBuildRule.Location = new System.Drawing.Point(28, 95);
            this._lblBuildRule.Name = "_lblBuildRule";
            this._lblBuildRule.TabIndex = 5;
            this._lblBuildRule.Text = "Build Rule";
            // 
            // _txtBuildRule
            // 
            this._txtBuildRule.Location = new System.Drawing.Point(131, 92);
            this._txtBuildRule.Name = "_txtBuildRule";
            this._txtBuildRule.Size = new System.Drawing.Size(228, 20);
            this._txtBuildRule.TabIndex = 6;
            // 
            // _lblRebuildRule
            // 
            this._lblRebuildRule.AutoSize = true;
            this._lblRebuildRule.Location = new System.Drawing.Point(28, 131);
            this._lblRebuildRule.Name = "_lblRebuildRule";
            this._lblRebuildRule.TabIndex = 7;
            this._lblRebuildRule.Text = "Rebuild Rule";
            // 
            // _txtRebuildRule
            // 
            this._txtRebuildRule.Location = new System.Drawing.Point(131, 128);
            this._txtRebuildRule.Name = "_txtRebuildRule";
            this._txtRebuildRule.Size = new System.Drawing.Size(228, 20);
            this._txtRebuildRule.TabIndex = 8;
            // 
            // _lblCleanRule
            // 
            this._lblCleanRule.AutoSize = true;
            this._lblCleanRule.Location = new System.Drawing.Point(28, 167);
            this._lblCleanRule.Name = "_lblCleanRule";
            this._lblCleanRule.TabIndex = 9;
            this._lblCleanRule.Text = "Clean Rule";
            // 
            // _txtCleanRule
            // 
            this._txtCleanRule.Location = new System.Drawing.Point(131, 164);
            this._txtCleanRule.Name = "_txtCleanRule";
            this._txtCleanRule.Size = new System.Drawing.Size(228, 20);
            this._txtCleanRule.TabIndex = 10;
            // 
            // _lblCompileCommand
            // 
            this._lblCompileCommand.AutoSize = true;
            this._lblCompileCommand.Location = new System.Drawing.Point(28, 203);
            this._lblCompileCommand.Name = "_lblCompileCommand";
            this._lblCompileCommand.TabIndex = 11;
            this._lblCompileCommand.Text = "Compile Command";
            // 
            // _txtCompileCommand
            // 
            this._txtCompileCommand.Location = new System.Drawing.Point(131, 200);
            this._txtCompileCommand.Name = "_txtCompileCommand";
            this._txtCompileCommand.Size = new System.Drawing.Size(228, 20);
            this._txtCompileCommand.TabIndex = 12;
            // 
            // _lblLinkCommand
            // 
            this._lblLinkCommand.AutoSize = true;
            this._lblLinkCommand.Location = new System.Drawing.Point(28, 239);
            this._lblLinkCommand.Name = "_lblLinkCommand";
            this._lblLinkCommand.TabIndex = 13;
            this._lblLinkCommand.Text = "Link Command";
            // 
            // _txtLinkCommand
            // 
            this._txtLinkCommand.Location = new System.Drawing.Point(131, 236);
            this._txtLinkCommand.Name = "_txtLinkCommand";
            this._txtLinkCommand.Size = new System.Drawing.Size(228, 20);
            this._txtLinkCommand.TabIndex = 14;
            // 
            // _lblOutputPath
            // 
            this._lblOutputPath.AutoSize = true;
            this._lblOutputPath.Location = new System.Drawing.Point(28, 275);
            this._lblOutputPath.Name = "_lblOutputPath";
            this._lblOutputPath.TabIndex = 15;
            this._lblOutputPath.Text = "Output Path";
            // 
            // _txtOutputPath
            // 
            this._txtOutputPath.Location = new System.Drawing.Point(131, 272);
            this._txtOutputPath.Name = "_txtOutputPath";
            this._txtOutputPath.Size = new System.Drawing.Size(184, 20);
            this._txtOutputPath.TabIndex = 16;
            // 
            // _btnBrowseOutputPath
            // 
            this._btnBrowseOutputPath.Location = new System.Drawing.Point(321, 269);
            this._btnBrowseOutputPath.Name = "_btnBrowseOutputPath";
            this._btnBrowseOutputPath.Size = new System.Drawing.Size(36, 23);
            this._btnBrowseOutputPath.TabIndex = 17;
            this._btnBrowseOutputPath.Text = "...";
            this._btnBrowseOutputPath.UseVisualStyleBackColor = true;
            this._btnBrowseOutputPath.Click += new System.EventHandler(this._btnBrowseOutputPath_Click);
            // 
            // _lblOutputFile
            // 
            this._lblOutputFile.AutoSize = true;
            this._lblOutputFile.Location = new System.Drawing.Point(28, 311);
            this._lblOutputFile.Name = "_lblOutputFile";
            this._lblOutputFile.TabIndex = 18;
            this._lblOutputFile.Text = "Output File";
            // 
            // _txtOutputFile
            // 
            this._txtOutputFile.Location = new System.Drawing.Point(131, 308);
            this._txtOutputFile.Name = "_txtOutputFile";
            this._txtOutputFile.Size = new System.Drawing.Size(184, 20);
            this._txtOutputFile.TabIndex = 19;
            // 
            // _btnBrowseOutputFile
            // 
            this._btnBrowseOutputFile.Location = new System.Drawing.Point(321, 305);
            this._btnBrowseOutputFile.Name = "_btnBrowseOutputFile";
            this._btnBrowseOutputFile.Size = new System.Drawing.Size(36, 23);
            this._btnBrowseOutputFile.TabIndex = 20;
            this._btnBrowseOutputFile.Text = "...";
            this._btnBrowseOutputFile.UseVisualStyleBackColor = true;
            this._btnBrowseOutputFile.Click += new System.EventHandler(this._btnBrowseOutputFile_Click);
            // 
            // BuildSettingsPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this._lblBuildType);
            this.Controls.Add(this._cmbBuildType);
            this.Controls.Add(this._lblBuildDir);
            this.Controls.Add(this._txtBuildDir);
            this.Controls.Add(this._btnBrowseBuildDir);
            this.Controls.Add(this._lblBuildRule);
            this.Controls.Add(this._txtBuildRule);
            this.Controls.Add(this._lblRebuildRule);
            this.Controls.Add(this._txtRebuildRule);
            this.Controls.Add(this._lblCleanRule);
            this.Controls.Add(this._txtCleanRule);
            this.Controls.Add(this._lblCompileCommand);
            this.Controls.Add(this._txtCompileCommand);
            this.Controls.Add(this._lblLinkCommand);
            this.Controls.Add(this._txtLinkCommand);
            this.Controls.Add(this._lblOutputPath);
            this.Controls.Add(this._txtOutputPath);
            this.Controls.Add(this._btnBrowseOutputPath);
            this.Controls.Add(this._lblOutputFile);
            this.Controls.Add(this._txtOutputFile);
            this.Controls.Add(this._btnBrowseOutputFile);
            this.Name = "BuildSettingsPanel";
            this.Size = new System.Drawing.Size(447, 395);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Label _lblBuildType;
        private System.Windows.Forms.ComboBox _cmbBuildType;
        private System.Windows.Forms.Label _lblBuildDir;
        private System.Windows.Forms.TextBox _txtBuildDir;
        private System.Windows.Forms.Button _btnBrowseBuildDir;
        private System.Windows.Forms.Label _lblBuildRule;
        private System.Windows.Forms.TextBox _txtBuildRule;
        private System.Windows.Forms.Label _lblRebuildRule;
        private System.Windows.Forms.TextBox _txtRebuildRule;
        private System.Windows.Forms.Label _lblCleanRule;
        private System.Windows.Forms.TextBox _txtCleanRule;
        private System.Windows.Forms.Label _lblCompileCommand;
        private System.Windows.Forms.TextBox _txtCompileCommand;
        private System.Windows.Forms.Label _lblLinkCommand;
        private System.Windows.Forms.TextBox _txtLinkCommand;
        private System.Windows.Forms.Label _lblOutputPath;
        private System.Windows.Forms.TextBox _txtOutputPath;
        private System.Windows.Forms.Button _btnBrowseOutputPath;
        private System.Windows.Forms.Label _lblOutputFile;
        private System.Windows.Forms.TextBox _txtOutputFile;
        private System.Windows.Forms.Button _btnBrowseOutputFile;
    }
}
