namespace VSBridgeProjectWizard
{
    partial class OverViewPanel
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
            this._lblOverView = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // _lblOverView
            // 
            this._lblOverView.Location = new System.Drawing.Point(28, 35);
            this._lblOverView.Name = "_lblOverView";
            this._lblOverView.Size = new System.Drawing.Size(370, 300);
            this._lblOverView.TabIndex = 0;
            this._lblOverView.Text = "This wizard creates a project that is built and debugged on a remote Linux machine.\r\n\r\n" +
                "Remote Settings: the target's host name, user name and password.\r\n\r\n" +
                "Application: where the project is kept, the Windows and the Unix folder of its sources, " +
                "and how the two are shared.\r\n\r\n" +
                "Build Settings: how and where the program is built on the target.\r\n\r\n" +
                "Debugging: the command to run, its arguments and its working folder.";
            // 
            // OverViewPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this._lblOverView);
            this.Name = "OverViewPanel";
            this.Size = new System.Drawing.Size(447, 395);
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Label _lblOverView;
    }
}
