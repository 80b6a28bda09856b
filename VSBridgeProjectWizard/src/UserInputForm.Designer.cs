namespace VSBridgeProjectWizard
{
    partial class UserInputForm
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

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(UserInputForm));
            this._btnPrev = new System.Windows.Forms.Button();
            this._btnNext = new System.Windows.Forms.Button();
            this._btnFinish = new System.Windows.Forms.Button();
            this._btnCancel = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.panel3 = new System.Windows.Forms.Panel();
            this._lnkApplication = new System.Windows.Forms.LinkLabel();
            this._lnkDebugging = new System.Windows.Forms.LinkLabel();
            this._lnkRemoteSettings = new System.Windows.Forms.LinkLabel();
            this._lnkBuildSettings = new System.Windows.Forms.LinkLabel();
            this._lnkOverview = new System.Windows.Forms.LinkLabel();
            this._lblCurrentPanelName = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.panel2 = new System.Windows.Forms.Panel();
            this.panel1.SuspendLayout();
            this.panel3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // _btnPrev
            // 
            this._btnPrev.BackColor = System.Drawing.SystemColors.ButtonFace;
            this._btnPrev.Enabled = false;
            this._btnPrev.Location = new System.Drawing.Point(56, 18);
            this._btnPrev.Name = "_btnPrev";
            this._btnPrev.Size = new System.Drawing.Size(75, 23);
            this._btnPrev.TabIndex = 0;
            this._btnPrev.Text = "< Previous";
            this._btnPrev.UseVisualStyleBackColor = false;
            this._btnPrev.Click += new System.EventHandler(this._btnPrev_Click);
            // 
            // _btnNext
            // 
            this._btnNext.BackColor = System.Drawing.SystemColors.ButtonFace;
            this._btnNext.Location = new System.Drawing.Point(145, 18);
            this._btnNext.Name = "_btnNext";
            this._btnNext.Size = new System.Drawing.Size(75, 23);
            this._btnNext.TabIndex = 1;
            this._btnNext.Text = "Next >";
            this._btnNext.UseVisualStyleBackColor = false;
            this._btnNext.Click += new System.EventHandler(this._btnNext_Click);
            // 
            // _btnFinish
            // 
            this._btnFinish.BackColor = System.Drawing.SystemColors.ButtonFace;
            this._btnFinish.Location = new System.Drawing.Point(234, 18);
            this._btnFinish.Name = "_btnFinish";
            this._btnFinish.Size = new System.Drawing.Size(75, 23);
            this._btnFinish.TabIndex = 2;
            this._btnFinish.Text = "Finish";
            this._btnFinish.UseVisualStyleBackColor = false;
            this._btnFinish.Click += new System.EventHandler(this._btnFinish_Click);
            // 
            // _btnCancel
            // 
            this._btnCancel.BackColor = System.Drawing.SystemColors.ButtonFace;
            this._btnCancel.Location = new System.Drawing.Point(323, 18);
            this._btnCancel.Name = "_btnCancel";
            this._btnCancel.Size = new System.Drawing.Size(75, 23);
            this._btnCancel.TabIndex = 3;
            this._btnCancel.Text = "Cancel";
            this._btnCancel.UseVisualStyleBackColor = false;
            this._btnCancel.Click += new System.EventHandler(this._btnCancel_Click);
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.SystemColors.Control;
            this.panel1.Controls.Add(this._btnCancel);
            this.panel1.Controls.Add(this._btnFinish);
            this.panel1.Controls.Add(this._btnNext);
            this.panel1.Controls.Add(this._btnPrev);
            this.panel1.Location = new System.Drawing.Point(186, 439);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(424, 52);
            this.panel1.TabIndex = 3;
            // 
            // panel3
            // 
            this.panel3.BackColor = System.Drawing.SystemColors.ControlLight;
            this.panel3.Controls.Add(this._lnkApplication);
            this.panel3.Controls.Add(this._lnkDebugging);
            this.panel3.Controls.Add(this._lnkRemoteSettings);
            this.panel3.Controls.Add(this._lnkBuildSettings);
            this.panel3.Controls.Add(this._lnkOverview);
            this.panel3.Location = new System.Drawing.Point(0, 75);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(182, 415);
            this.panel3.TabIndex = 1;
            // 
            // _lnkApplication
            // 
            this._lnkApplication.AutoSize = true;
            this._lnkApplication.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this._lnkApplication.LinkColor = System.Drawing.Color.Black;
            this._lnkApplication.Location = new System.Drawing.Point(12, 79);
            this._lnkApplication.Name = "_lnkApplication";
            this._lnkApplication.Size = new System.Drawing.Size(59, 13);
            this._lnkApplication.TabIndex = 2;
            this._lnkApplication.TabStop = true;
            this._lnkApplication.Tag = "2";
            this._lnkApplication.Text = "Application";
            this._lnkApplication.Click += new System.EventHandler(this.LinkClicked);
            // 
            // _lnkDebugging
            // 
            this._lnkDebugging.AutoSize = true;
            this._lnkDebugging.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this._lnkDebugging.LinkColor = System.Drawing.Color.Black;
            this._lnkDebugging.Location = new System.Drawing.Point(12, 137);
            this._lnkDebugging.Name = "_lnkDebugging";
            this._lnkDebugging.Size = new System.Drawing.Size(59, 13);
            this._lnkDebugging.TabIndex = 4;
            this._lnkDebugging.TabStop = true;
            this._lnkDebugging.Tag = "4";
            this._lnkDebugging.Text = "Debugging";
            this._lnkDebugging.Click += new System.EventHandler(this.LinkClicked);
            // 
            // _lnkRemoteSettings
            // 
            this._lnkRemoteSettings.AutoSize = true;
            this._lnkRemoteSettings.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this._lnkRemoteSettings.LinkColor = System.Drawing.Color.Black;
            this._lnkRemoteSettings.Location = new System.Drawing.Point(12, 50);
            this._lnkRemoteSettings.Name = "_lnkRemoteSettings";
            this._lnkRemoteSettings.Size = new System.Drawing.Size(85, 13);
            this._lnkRemoteSettings.TabIndex = 1;
            this._lnkRemoteSettings.TabStop = true;
            this._lnkRemoteSettings.Tag = "1";
            this._lnkRemoteSettings.Text = "Remote Settings";
            this._lnkRemoteSettings.Click += new System.EventHandler(this.LinkClicked);
            // 
            // _lnkBuildSettings
            // 
            this._lnkBuildSettings.AutoSize = true;
            this._lnkBuildSettings.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this._lnkBuildSettings.LinkColor = System.Drawing.Color.Black;
            this._lnkBuildSettings.Location = new System.Drawing.Point(12, 108);
            this._lnkBuildSettings.Name = "_lnkBuildSettings";
            this._lnkBuildSettings.Size = new System.Drawing.Size(71, 13);
            this._lnkBuildSettings.TabIndex = 3;
            this._lnkBuildSettings.TabStop = true;
            this._lnkBuildSettings.Tag = "3";
            this._lnkBuildSettings.Text = "Build Settings";
            this._lnkBuildSettings.Click += new System.EventHandler(this.LinkClicked);
            // 
            // _lnkOverview
            // 
            this._lnkOverview.AutoSize = true;
            this._lnkOverview.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this._lnkOverview.LinkColor = System.Drawing.Color.Black;
            this._lnkOverview.Location = new System.Drawing.Point(12, 21);
            this._lnkOverview.Name = "_lnkOverview";
            this._lnkOverview.Size = new System.Drawing.Size(56, 13);
            this._lnkOverview.TabIndex = 0;
            this._lnkOverview.TabStop = true;
            this._lnkOverview.Tag = "0";
            this._lnkOverview.Text = "Over View";
            this._lnkOverview.Click += new System.EventHandler(this.LinkClicked);
            // 
            // _lblCurrentPanelName
            // 
            this._lblCurrentPanelName.AutoSize = true;
            this._lblCurrentPanelName.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this._lblCurrentPanelName.Location = new System.Drawing.Point(134, 16);
            this._lblCurrentPanelName.Name = "_lblCurrentPanelName";
            this._lblCurrentPanelName.Size = new System.Drawing.Size(78, 16);
            this._lblCurrentPanelName.TabIndex = 0;
            this._lblCurrentPanelName.Text = "Over View";
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.Location = new System.Drawing.Point(12, 0);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(85, 72);
            this.pictureBox1.TabIndex = 11;
            this.pictureBox1.TabStop = false;
            // 
            // panel2
            // 
            this.panel2.BackColor = System.Drawing.SystemColors.ControlLight;
            this.panel2.Location = new System.Drawing.Point(186, 75);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(424, 358);
            this.panel2.TabIndex = 2;
            // 
            // UserInputForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.ControlLightLight;
            this.ClientSize = new System.Drawing.Size(610, 489);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this._lblCurrentPanelName);
            this.Controls.Add(this.panel3);
            this.Controls.Add(this.panel1);
            this.Name = "UserInputForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = "VSBridge Project Wizard";
            this.panel1.ResumeLayout(false);
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Button _btnPrev;
        private System.Windows.Forms.Button _btnNext;
        private System.Windows.Forms.Button _btnFinish;
        private System.Windows.Forms.Button _btnCancel;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Panel panel3;
        private System.Windows.Forms.Label _lblCurrentPanelName;
        private System.Windows.Forms.LinkLabel _lnkOverview;
        private System.Windows.Forms.LinkLabel _lnkRemoteSettings;
        private System.Windows.Forms.LinkLabel _lnkBuildSettings;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.LinkLabel _lnkDebugging;
        private System.Windows.Forms.LinkLabel _lnkApplication;
        private System.Windows.Forms.Panel panel2;
    }
}
