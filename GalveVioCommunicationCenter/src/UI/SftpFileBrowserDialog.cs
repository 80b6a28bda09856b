/*
 * Lets the user pick one remote file in the browser inherited from UnixBrowserDialog, then records
 * its location as Path, FileName and FullPath. The connecting constructor passes host, user and
 * password to the base, hides the folder details panel and relabels the action button. IsValid
 * turns the current selection into those three values, or it warns and returns false.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace GalveVio.CommunicationCenter.UI
{
    public class SftpFileBrowserDialog : UnixBrowserDialog
    {
        private IContainer components = null;



        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // SftpFileBrowserDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(742, 423);
            this.Name = "SftpFileBrowserDialog";
            this.Text = "SftpFileBrowserDialog";
            this.ResumeLayout(false);

        }
        internal SftpFileBrowserDialog()
        {
            InitializeComponent();
        }

        public SftpFileBrowserDialog(string host, string user, string password)
            : base(host, user, password)
        {
            InitializeComponent();
            _pnlFolderDetails.Visible = false;
            _btnAction.Text = "Select";
        }

        /// <summary>
        /// A typed name takes priority over the list selection. With no typed name, exactly one
        /// selected entry of type File or Link is required.
        /// </summary>
        protected override bool IsValid()
        {
            var isValid = false;
            if (!String.IsNullOrEmpty(_cmbFileName.Text))
            {
                var node = (FileSystemNodeTreeViewNode)_treeView.SelectedNode;
                var fileSystemNode = node.FileSystemNode;
                Path = fileSystemNode.FullPath;
                FileName = _cmbFileName.Text;
                FullPath = Path + "/" + FileName;
                // Collapses the doubled slash that appears when Path already ends in a slash: for
                // example, "/" + "/" + "a.txt" gives "//a.txt", which becomes "/a.txt".
                FullPath = FullPath.Replace("//", "/");
                isValid = true;
            }
            else if (_lstFileSystemNodes.SelectedItems.Count == 1)
            {
                var item = (FileSystemNodeListViewItem)_lstFileSystemNodes.SelectedItems[0];
                var fileSystemNode = item.FileSystemNode;
                if (fileSystemNode.FileSystemNodeType == FileSystemNodeType.File || fileSystemNode.FileSystemNodeType == FileSystemNodeType.Link)
                {
                    Path = fileSystemNode.Path;
                    FileName = fileSystemNode.Name;
                    FullPath = Path + "/" + FileName;
                    FullPath = FullPath.Replace("//", "/");
                    isValid = true;
                }
            }
            if (!isValid)
            {
                MessageBox.Show("Unable to locate file.", "VSBridge", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            return isValid;
        }
    }
}
