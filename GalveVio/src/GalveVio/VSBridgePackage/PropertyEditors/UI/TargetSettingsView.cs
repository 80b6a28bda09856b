#region Using directives

using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.ComponentModel;
using GalveVio.VSBridgePackage.CommunicationCenter;
using System.Drawing;

using GalveVio.CommunicationCenter;

#endregion

namespace GalveVio.VSBridgePackage.PropertyEditors.UI
{
    public class TargetSettingsView : System.Windows.Forms.UserControl
    {
        private IContainer components;
        private ListBox _lstBoxTargets;
        private Button _btnNew;
        private Button _btnEdit;
        private Button _btnDelete;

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

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this._lstBoxTargets = new System.Windows.Forms.ListBox();
            this._btnNew = new System.Windows.Forms.Button();
            this._btnEdit = new System.Windows.Forms.Button();
            this._btnDelete = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // _lstBoxTargets
            // 
            this._lstBoxTargets.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left)));
            this._lstBoxTargets.FormattingEnabled = true;
            this._lstBoxTargets.Location = new System.Drawing.Point(13, 13);
            this._lstBoxTargets.Name = "_lstBoxTargets";
            this._lstBoxTargets.Size = new System.Drawing.Size(245, 277);
            this._lstBoxTargets.TabIndex = 0;
            this._lstBoxTargets.SelectedValueChanged += new System.EventHandler(this._lstBoxTargets_SelectedValueChanged);
            // 
            // _btnNew
            // 
            this._btnNew.Location = new System.Drawing.Point(264, 13);
            this._btnNew.Name = "_btnNew";
            this._btnNew.Size = new System.Drawing.Size(85, 25);
            this._btnNew.TabIndex = 1;
            this._btnNew.Text = "New";
            this._btnNew.UseVisualStyleBackColor = true;
            this._btnNew.Click += new System.EventHandler(this._btnNew_Click);
            // 
            // _btnEdit
            // 
            this._btnEdit.Location = new System.Drawing.Point(264, 44);
            this._btnEdit.Name = "_btnEdit";
            this._btnEdit.Size = new System.Drawing.Size(85, 25);
            this._btnEdit.TabIndex = 2;
            this._btnEdit.Text = "Edit";
            this._btnEdit.UseVisualStyleBackColor = true;
            this._btnEdit.Click += new System.EventHandler(this._btnEdit_Click);
            // 
            // _btnDelete
            // 
            this._btnDelete.Location = new System.Drawing.Point(264, 75);
            this._btnDelete.Name = "_btnDelete";
            this._btnDelete.Size = new System.Drawing.Size(85, 25);
            this._btnDelete.TabIndex = 3;
            this._btnDelete.Text = "Delete";
            this._btnDelete.UseVisualStyleBackColor = true;
            this._btnDelete.Click += new System.EventHandler(this._btnDelete_Click);
            // 
            // TargetSettingsView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this._btnDelete);
            this.Controls.Add(this._btnEdit);
            this.Controls.Add(this._btnNew);
            this.Controls.Add(this._lstBoxTargets);
            this.Name = "TargetSettingsView";
            this.Size = new System.Drawing.Size(358, 299);
            this.ResumeLayout(false);

        }

        #endregion


        public event EventHandler SelectedTargetChanged;
        public event EventHandler NewTarget;
        public event EventHandler EditTarget;
        

        private string _editKey;

        public TargetSettingsView()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            // Edit and Delete act on a selection, and the list starts with none.
            _btnDelete.Enabled = _btnEdit.Enabled = false;
        }


        /// <summary>
        /// This hides Control.Enabled. The setter switches the list and the New button, and Edit
        /// and Delete only while a target is selected; the getter reads the base value.
        /// </summary>
        public new bool Enabled
        {
            get
            {
                return base.Enabled;
            }
            set
            {
                // New and the list follow the value directly.
                _btnNew.Enabled = _lstBoxTargets.Enabled = value;
                // Edit and Delete act on the selected target, so they need one.
                _btnEdit.Enabled = _btnDelete.Enabled = value && SelectedTarget != null;
            }
        }

        /// <summary>
        /// Null when nothing is selected; the setter selects the list item matching the given
        /// object.
        /// </summary>
        public TargetSettings SelectedTarget
        {
            get
            {
                return (TargetSettings)_lstBoxTargets.SelectedItem;
            }
            set
            {
                _lstBoxTargets.SelectedItem = value;
            }
        }




        /// <summary>
        /// Returns without asking when nothing is selected. Answering No leaves the list and the
        /// collection as they were. On Yes the item leaves the list, then the collection, and only
        /// then is the collection saved.
        /// </summary>
        private void DeleteSelectedItem()
        {
            if (_lstBoxTargets.SelectedItem == null)
                return;

            TargetSettings ts = (TargetSettings)_lstBoxTargets.SelectedItem;


            string sMsg = string.Format("Are you sure you want to delete stored target '{0}'?", ts.ToString());
            DialogResult result = MessageBox.Show(sMsg, "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question);

            if (result == DialogResult.No)
                return;


            _lstBoxTargets.Items.Remove(ts);
            TargetSettingsCollection.Instance.Remove(ts);
            TargetSettingsCollection.Instance.Save();
        }


        private void FillTargets()
        {
            // The selected object is kept so the selection can be restored after the list is
            // rebuilt.
            TargetSettings current = (TargetSettings)_lstBoxTargets.SelectedItem;

            // BeginUpdate and EndUpdate bracket the clear and re-add, so the list is redrawn once
            // instead of once per item.
            _lstBoxTargets.BeginUpdate();
            _lstBoxTargets.Items.Clear();

            // Items follow the collection's enumeration order; with three stored targets the list
            // holds exactly those three after each fill.
            foreach (TargetSettings ts in TargetSettingsCollection.Instance.Values)
            {
                _lstBoxTargets.Items.Add(ts);
            }
            _lstBoxTargets.SelectedItem = current;
            _lstBoxTargets.EndUpdate();
        }



        #region Event Handlers

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
        }


        /// <summary>
        /// Overridden so that repainting also rebuilds the list; the dialog relies on this on load
        /// and after a save.
        /// </summary>
        public override void Refresh()
        {
            base.Refresh();
            FillTargets();
        }




        private void ListBoxTargets_MouseDoubleClick(object sender, MouseEventArgs e)
        {
           
        }

        private void _lstBoxTargets_SelectedValueChanged(object sender, EventArgs e)
        {
            // Keeps Edit and Delete matched to whether a target is selected, then passes the
            // list's event args on to listeners such as the dialog.
            _btnDelete.Enabled = _btnEdit.Enabled = SelectedTarget != null;
            if (SelectedTargetChanged != null)
                SelectedTargetChanged(this, e);
        }

        private void _btnDelete_Click(object sender, EventArgs e)
        {
            DeleteSelectedItem();
        }

        private void _btnNew_Click(object sender, EventArgs e)
        {
            // The view does not switch to editing itself; the dialog handles this event and shows
            // its edit panel.
            if (NewTarget != null)
                NewTarget(this, e);
        }

        private void _btnEdit_Click(object sender, EventArgs e)
        {
            if (EditTarget != null)
                EditTarget(this, e);
        }



        #endregion
    }
}
