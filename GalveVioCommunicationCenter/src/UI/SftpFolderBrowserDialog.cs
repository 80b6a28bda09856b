/*
 * Lets the user pick one remote folder in the inherited Unix browser dialog and records it as Path
 * and FullPath. The connecting constructor hides the file details panel, relabels the action
 * button and installs Filter as the base's FilterDelegate. IsValid resolves a typed folder name, a
 * single listed directory or the current tree node, and shows a warning when the chosen source
 * gives no folder.
 */
using System;
using System.Windows.Forms;
using Tamir.SharpSsh.jsch;

namespace GalveVio.CommunicationCenter.UI
{
    public class SFtpFolderBrowserDialog : UnixBrowserDialog
    {
        System.ComponentModel.IContainer components = default(System.ComponentModel.IContainer);

        internal SFtpFolderBrowserDialog()
        {
            InitializeComponent();
        }

        public SFtpFolderBrowserDialog(string host, string user, string password) : base(host, user, password)
        {
            InitializeComponent();
            _pnlFileDetails.Visible = false;
            _btnAction.Text = "Select";
            FilterDelegate = Filter;
        }

        /// <summary>
        /// Returns true for each listing entry that is not a directory.
        /// </summary>
        bool Filter(ChannelSftp.LsEntry entry)
        {
            return !entry.getAttrs().isDir();
        }

        /// <summary>
        /// Checks three sources in order. A typed name is joined to the selected tree node's path
        /// and accepted only if FindNodeByPath finds it. Otherwise, a lone list selection must be a
        /// directory. When the list does not have exactly one selection, the tree node is taken as
        /// is and always accepted.
        /// </summary>
        protected override bool IsValid()
        {
            var isValid = false;
            if (!String.IsNullOrEmpty(_txtFolder.Text))
            {
                var node = (FileSystemNodeTreeViewNode)_treeView.SelectedNode;
                var fileSystemNode = node.FileSystemNode;
                Path = fileSystemNode.FullPath;
                FullPath = Path + "/" + _txtFolder.Text;
                // For example, Path "/home/" and text "logs" give "/home//logs", which is
                // collapsed to "/home/logs".
                FullPath = FullPath.Replace("//", "/");
                isValid = FindNodeByPath(FullPath) != null;
            }
            else if (_lstFileSystemNodes.SelectedItems.Count == 1)
            {
                var item = (FileSystemNodeListViewItem)_lstFileSystemNodes.SelectedItems[0];
                var fileSystemNode = item.FileSystemNode;
                if (fileSystemNode.FileSystemNodeType == FileSystemNodeType.Dir)
                {
                    Path = fileSystemNode.Path;
                    FileName = "";
                    FullPath = fileSystemNode.FullPath;
                    isValid = true;
                }
            }
            else
            {
                var item = (FileSystemNodeTreeViewNode)_treeView.SelectedNode;
                var fileSystemNode = item.FileSystemNode;
                Path = fileSystemNode.Path;
                FullPath = fileSystemNode.FullPath;
                isValid = true;
            }
            if (!isValid)
            {
                MessageBox.Show("Unable to locate folder.", "VSBridge", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            return isValid;
        }



        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates the container that Dispose releases.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Text = "Form1";

        }
    }
}
