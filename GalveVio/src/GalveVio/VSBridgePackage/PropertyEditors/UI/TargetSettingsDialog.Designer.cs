namespace GalveVio.VSBridgePackage.PropertyEditors.UI
{
    partial class TargetSettingsDialog
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this._btnTestConnection = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.label6 = new System.Windows.Forms.Label();
            this._btnClose = new System.Windows.Forms.Button();
            this._targetView = new GalveVio.VSBridgePackage.PropertyEditors.UI.TargetSettingsView();
            this._targetEdit = new GalveVio.VSBridgePackage.PropertyEditors.UI.TargetSettingsEdit();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // _btnTestConnection
            // 
            this._btnTestConnection.Location = new System.Drawing.Point(12, 10);
            this._btnTestConnection.Name = "_btnTestConnection";
            this._btnTestConnection.Size = new System.Drawing.Size(114, 26);
            this._btnTestConnection.TabIndex = 4;
            this._btnTestConnection.Text = "Test Connection";
            this._btnTestConnection.UseVisualStyleBackColor = true;
            this._btnTestConnection.Click += new System.EventHandler(this._btnTestConnection_Click_1);
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.label6);
            this.panel1.Controls.Add(this._btnTestConnection);
            this.panel1.Controls.Add(this._btnClose);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 231);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(357, 47);
            this.panel1.TabIndex = 11;
            // 
            // label6
            // 
            this.label6.BackColor = System.Drawing.SystemColors.ButtonHighlight;
            this.label6.Dock = System.Windows.Forms.DockStyle.Top;
            this.label6.Location = new System.Drawing.Point(0, 0);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(357, 1);
            this.label6.TabIndex = 10;
            this.label6.Text = "label6";
            // 
            // _btnClose
            // 
            this._btnClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this._btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this._btnClose.Location = new System.Drawing.Point(264, 10);
            this._btnClose.Name = "_btnClose";
            this._btnClose.Size = new System.Drawing.Size(85, 26);
            this._btnClose.TabIndex = 3;
            this._btnClose.Text = "Close";
            this._btnClose.UseVisualStyleBackColor = true;
            this._btnClose.Click += new System.EventHandler(this._btnClose_Click);
            // 
            // _targetView
            // 
            this._targetView.Location = new System.Drawing.Point(0, 0);
            this._targetView.Name = "_targetView";
            this._targetView.SelectedTarget = null;
            this._targetView.Size = new System.Drawing.Size(358, 228);
            this._targetView.TabIndex = 0;
            this._targetView.EditTarget += new System.EventHandler(this._targetView_EditTarget);
            this._targetView.NewTarget += new System.EventHandler(this._targetView_NewTarget);
            this._targetView.SelectedTargetChanged += new System.EventHandler(this._targetView_SelectedTargetChanged);
            // 
            // _targetEdit
            // 
            this._targetEdit.Dock = System.Windows.Forms.DockStyle.Top;
            this._targetEdit.Location = new System.Drawing.Point(0, 0);
            this._targetEdit.Name = "_targetEdit";
            this._targetEdit.Size = new System.Drawing.Size(357, 228);
            this._targetEdit.TabIndex = 0;
            this._targetEdit.Target = null;
            this._targetEdit.TargetSaved += new System.EventHandler(this._targetEdit_TargetSaved);
            this._targetEdit.BackClicked += new System.EventHandler(this._targetEdit_BackClicked);
            // 
            // TargetSettingsDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(357, 278);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this._targetView);
            this.Controls.Add(this._targetEdit);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "TargetSettingsDialog";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = "Targets";
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Button _btnTestConnection;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Button _btnClose;
        private TargetSettingsView _targetView;
        private TargetSettingsEdit _targetEdit;
        private System.Windows.Forms.Label label6;
    }
}
