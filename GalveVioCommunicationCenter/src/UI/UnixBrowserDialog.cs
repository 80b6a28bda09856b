/*
 * Browses a remote Unix file system over an SFTP connection taken from a shared pool, in a modal
 * dialog. Folders appear in a tree, the current folder's entries in a details list, and its
 * subfolders in a path combo. Navigation runs through GotoPath: a path whose every level is in the
 * shared directory cache is shown at once, and otherwise _worker lists the missing levels and its
 * completion handler fills the tree, list and combo. Tree selection, list activation, Up, Back,
 * Forward, typed paths and Refresh all end in GotoPath, while expanding an unloaded tree folder
 * uses a second worker. The action button saves the tree's folder to the registry and closes with
 * OK.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Win32;
using Tamir.SharpSsh.jsch;

namespace GalveVio.CommunicationCenter.UI
{
    /// <summary>
    /// Subclasses can reach FilterDelegate, IsValid, the protected result setters and several
    /// protected controls; the rest of the browsing logic is private.
    /// </summary>
    public class UnixBrowserDialog : Form
    {
        [System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint = "SendMessage")]
        public static extern int SendMessage(int hWnd, int msg, int wParam, IntPtr lParam);

        #region NestedTypes

        /// <summary>
        /// One listed directory entry, built on the worker thread from an LsEntry and the folder it
        /// was listed in. Date, size and permissions are kept as display strings for the list
        /// columns.
        /// </summary>
        protected class FileSystemNode
        {
            /// <summary>
            /// Used only by CreateRoot, which sets the fields itself because the root has no
            /// LsEntry.
            /// </summary>
            private FileSystemNode()
            { }

            /// <summary>
            /// path is the cache key of the listed folder. For example, "/usr" with entry "lib"
            /// gives Name "lib" and FullPath "/usr/lib".
            /// </summary>
            public FileSystemNode(ChannelSftp.LsEntry lsEntry, string path)
            {
                LsEntry = lsEntry;
                Path = path;
                Name = lsEntry.getFilename();
                FullPath = String.Format("{0}/{1}", path, Name);
                // At the root, path "/" and name "etc" join to "//etc"; collapsing gives "/etc",
                // the same form used as cache keys.
                FullPath = FullPath.Replace("//", "/");
                ModifiedDate = lsEntry.getAttrs().getMtimeString();
                Permissions = lsEntry.getAttrs().getPermissionsString();
                Size = Convert.ToString(lsEntry.getAttrs().getSize());
                // The type picks the image key, and only Dir entries go into the tree and the path
                // combo.
                FileSystemNodeType = lsEntry.GetNodeType();
            }

            /// <summary>
            /// Path is the folder the entry sits in, while FullPath is the entry's own path;
            /// CreateNewFolder and file activation rely on Path being the folder.
            /// </summary>
            public string    Path { get; private set; }
            public string    FullPath{ get; private set; }
            public string    Name { get; private set; }
            public string    ModifiedDate { get; private set; }
            public string    Permissions { get; private set; }
            public string    Size { get; private set; }
            public ChannelSftp.LsEntry LsEntry { get; private set; }
            public FileSystemNodeType FileSystemNodeType { get; private set; }

            /// <summary>
            /// The root has no LsEntry, and its date, size and permissions stay null.
            /// </summary>
            public static FileSystemNode CreateRoot()
            {
                FileSystemNode node = new FileSystemNode();
                node.Path = "/";
                node.FullPath = "/";
                node.Name = "/";
                node.FileSystemNodeType = FileSystemNodeType.Dir;

                return node;
            }
        }

        /// <summary>
        /// Carries the normalized target path and the outcome from AsyncRetrieveNodeList to the
        /// completion handlers through e.Result.
        /// </summary>
        private class AsyncResult
        {
            public AsyncResult(string targetPath, bool isSuccess)
            {
                Path = targetPath;
                IsSuccess = isSuccess;
            }

            public string Path { get; private set; }
            /// <summary>
            /// IsSuccess is true only when every level of Path was cached or listed without a
            /// failure.
            /// </summary>
            public bool IsSuccess { get; set; }
        }

        /// <summary>
        /// Row of the details list. It keeps the FileSystemNode so the selection handlers can read
        /// its type and paths.
        /// </summary>
        protected class FileSystemNodeListViewItem : ListViewItem
        {
            public FileSystemNodeListViewItem(FileSystemNode node)
            {
                Text = node.Name;
                // The key must match an image key in imageList1: "Dir", "File" or "Link".
                ImageKey = node.FileSystemNodeType.ToString();
                FileSystemNode = node;
                // In the order of the columns: Size, Date, Permissions.
                SubItems.Add(node.Size);
                SubItems.Add(node.ModifiedDate);
                SubItems.Add(node.Permissions);
            }

            public FileSystemNode FileSystemNode { get; private set; }
        }

        /// <summary>
        /// Tree node for one folder. Its Text is the folder name, which FindNodeByPath matches
        /// segment by segment.
        /// </summary>
        protected class FileSystemNodeTreeViewNode : TreeNode
        {
            public FileSystemNodeTreeViewNode(FileSystemNode node)
            {
                Text = node.Name;
                ImageKey = node.FileSystemNodeType.ToString();
                // The "*" child is a placeholder that gives an unloaded folder an expand glyph;
                // _treeView_BeforeExpand looks for exactly this single child to know the folder
                // still needs listing.
                Nodes.Add("*");
                FileSystemNode = node;
            }

            public FileSystemNode FileSystemNode { get; private set; }
        }

        #endregion//NestedTypes

        #region ReadOnly Fields

        /// <summary>
        /// Opened under HKEY_LOCAL_MACHINE by GetMyRoot. The value named by BrowserLastPath holds
        /// the folder saved by the action button and is read back when the dialog is next opened.
        /// </summary>
        private const string MyRootKey = @"SOFTWARE\Renlatix";
        private const string BrowserLastPath = "BrowserLastPath";

        /// <summary>
        /// Win32 combo box message: wParam 1 shows the dropdown list, 0 hides it.
        /// </summary>
        private const int CB_SHOWDROPDOWN = 0x14F;

        #endregion//ReadOnly Fields

        #region Fields

        /// <summary>
        /// AsyncRetrieveNodeList holds this lock for its whole walk, so the two workers list
        /// folders and write the cache one after the other, never together.
        /// </summary>
        private readonly object _sync = new object();
        /// <summary>
        /// Serves navigation: its completion handler adds the path to the history and selects and
        /// shows it.
        /// </summary>
        private readonly System.ComponentModel.BackgroundWorker _worker;
        /// <summary>
        /// Loads the children of a folder being expanded. Its completion only fills and expands the
        /// tree, leaving the list, combo and history untouched.
        /// </summary>
        private readonly System.ComponentModel.BackgroundWorker _workerCollapse;
        /// <summary>
        /// Obtained from the pool in the three-argument constructor. It is released in OnClosed
        /// when the form was shown, or in ShowDialog when it was not.
        /// </summary>
        private IDorratecFtp _sftpConnection;
        /// <summary>
        /// Visited paths, oldest first. _posSelectionHistory counts back from the last entry.
        /// </summary>
        private List<string> _selectionHistory;
        /// <summary>
        /// True only while GoBack or GoForward call GotoPath, so AddToHistory leaves the list alone
        /// during those calls.
        /// </summary>
        private bool _isNavigatingHistory;
        /// <summary>
        /// Zero means the newest history entry is shown.
        /// </summary>
        private int _posSelectionHistory;
        /// <summary>
        /// Follows the path combo's DropDown and DropDownClosed events so that ProcessCmdKey can
        /// tell the first Tab from later ones.
        /// </summary>
        private bool _isCmbDroppedDown;
        /// <summary>
        /// Keys are absolute folder paths with single slashes and no trailing slash, "/" for the
        /// root. Entries are written on the worker thread and read on the UI thread.
        /// </summary>
        private volatile Dictionary<string, ICollection<FileSystemNode>> _cachedFileSystem;
        /// <summary>
        /// Read once in the constructor; both OnLoad and ShowDialog refuse to show the browser
        /// while it is false.
        /// </summary>
        private bool _isConnected;
        /// <summary>
        /// Set only by the three-argument constructor and used for pooling, the window title and
        /// the error text.
        /// </summary>
        private readonly string _host;
        private readonly string _user;
        private readonly string _password;
        /// <summary>
        /// Returns true for entries to hide; null keeps all.
        /// </summary>
        protected EntryFilter FilterDelegate;

        #endregion//Fields

        #region Delegates

        protected delegate bool EntryFilter(ChannelSftp.LsEntry entry);

        #endregion//Delegates

        #region cTor and Init

        /// <summary>
        /// Hooks both workers to the same DoWork method but to different completion handlers. The
        /// cache, root node and connection are created only by the three-argument constructor,
        /// which runs this one first.
        /// </summary>
        public UnixBrowserDialog()
        {
            InitializeComponent();
            _worker = new BackgroundWorker();
            _worker.DoWork += AsyncRetrieveNodeList;
            _worker.RunWorkerCompleted += OnAsyncRetrieveNodeListFinishedForDblClickFolder;

            _workerCollapse = new BackgroundWorker();
            _workerCollapse.DoWork += AsyncRetrieveNodeList;
            _workerCollapse.RunWorkerCompleted += OnAsyncRetrieveNodeListFinishedForCollapse;
           
            _selectionHistory = new List<string>();
            // Selects the single "Any(*.*)" item that the designer adds.
            _cmbFileFilter.SelectedIndex = 0;
        }

        /// <summary>
        /// Because of :this(), InitializeComponent has already created the tree and list before
        /// this body adds the root node or navigates.
        /// </summary>
        public UnixBrowserDialog(string host, string user, string password):this()
        {
            _host = host;
            _user = user;
            _password = password;
            _cachedFileSystem = new Dictionary<string, ICollection<FileSystemNode>>();

            if (!DesignMode)
            {
                base.Text = String.Format("{0}@{1}", user, host);
                // The root node must exist before any navigation, because FindNodeByPath and
                // PopulateTreeView start from Nodes[0].
                _treeView.Nodes.Add(new FileSystemNodeTreeViewNode(FileSystemNode.CreateRoot()));
                // The connection comes from the shared pool and is handed back in OnClosed.
                _sftpConnection = TargetsPool.GetInstance().ObtainSftpTarget(_host, _user, _password);
                // If the pool returns an unconnected target, no navigation is started and the
                // dialog later reports the failure instead of showing.
                _isConnected = _sftpConnection.IsConnected();
            
                if (_isConnected)
                {
                    var lastPath = GetLastPath();
                    if (!String.IsNullOrEmpty(lastPath))
                    {
                        // With a saved path, the listing may start on the worker before the dialog
                        // is shown.
                        GotoPath(lastPath);
                    }
                    else
                    {
                        // Selecting the root raises AfterSelect, which loads "/".
                        _treeView.SelectedNode = _treeView.Nodes[0];
                    }
                }
            }
        }

        #endregion//cTor and Init

        #region Properties

        /// <summary>
        /// In this class only _lstFileSystemNodes_ItemActivate sets these three. Pressing the
        /// action button on its own leaves them as they were.
        /// </summary>
        public string Path { get; protected set; }
        public string FileName { get; protected set; }
        public string FullPath { get; protected set; }

        /// <summary>
        /// The setter discards every value, so the "user@host" title written through base.Text
        /// stays; any assignment to Text, the designer's included, has no effect.
        /// </summary>
        public override string Text
        {
            get{ return base.Text; }
            set
            {
                //avoid Text resetting
            }
        }

        #endregion//Properties

        #region Overrides

        /// <summary>
        /// Runs on every close of a shown form, including the Close made in OnLoad, so the pooled
        /// connection is handed back once per shown dialog.
        /// </summary>
        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            TargetsPool.GetInstance().ReleaseSftpTarget(_sftpConnection);
        }

        /// <summary>
        /// ShowDialog is hidden with "new", so a call through a Form reference skips its check;
        /// this repeats it. Returning before base.OnLoad keeps the Load event from firing.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            if (!_isConnected)
            {
                string msg = String.Format("Unable to connect with credentials {0}@{1}", _user, _host);
                MessageBox.Show(msg, "VSBridge", MessageBoxButtons.OK, MessageBoxIcon.Error);
                // Cancel is set before Close so the caller of ShowDialog gets Cancel for a failed
                // connection.
                DialogResult = DialogResult.Cancel;
                Close();
                return;
            }

            base.OnLoad(e);
        }

        /// <summary>
        /// A direct call on a UnixBrowserDialog reference takes this path and never creates the
        /// window when the connection is down.
        /// </summary>
        public new DialogResult ShowDialog()
        {
            if (!_isConnected)
            {
                string msg = String.Format("Unable to connect with credentials {0}@{1}", _user, _host);
                MessageBox.Show(msg, "VSBridge", MessageBoxButtons.OK, MessageBoxIcon.Error);
                DialogResult = DialogResult.Cancel;
                // The form is not shown, so OnClosed does not hand the connection back.
                TargetsPool.GetInstance().ReleaseSftpTarget(_sftpConnection);
                return DialogResult;
            }
            
            return base.ShowDialog();
        }

        #endregion//Overrides

        #region TreeView Methods

        /// <summary>
        /// A fully cached path is shown synchronously; otherwise the listing is fetched on _worker
        /// and shown by its completion handler. Only one fetch can run, so a second uncached path
        /// asked for during a fetch is ignored and the first one is shown.
        /// </summary>
        private void GotoPath(string path)
        {
            // The cache keys have single slashes and no trailing one, "/" for the root.
            path = "/" + String.Join("/", path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries));
            // For example, "usr//lib/" becomes "/usr/lib", and both "" and "/" become "/", before
            // the cache is checked.
            if (IsWholePathCached(path))
            {
                var treeNode = FindNodeByPath(path);
                // Selecting a different node raises AfterSelect, which calls GotoPath again with
                // the same cached path. That nested call does the same display, and AddToHistory
                // skips the duplicate entry.
                _treeView.SelectedNode = treeNode;
                PopulateListView(path);
                PopulateCombo(path);
                // If the node still holds its "*" placeholder, expanding it goes through
                // _treeView_BeforeExpand, which loads its children on _workerCollapse.
                treeNode.Expand();
                AddToHistory(path);
                return;
            }
            else if (!_worker.IsBusy)
            {
                // The normalized path is passed on, so the worker's cache keys and
                // AsyncResult.Path use the same form as the cache.
                _worker.RunWorkerAsync(path);
            }
        }

        /// <summary>
        /// Level counts from the root: 0 for "/", 1 for "/usr" and 2 for "/usr/lib".
        /// </summary>
        private int GetDepth()
        {
            return _treeView.SelectedNode.Level;
        }

        /// <summary>
        /// Folders sort before everything else. Files and links form one group ordered by name, so
        /// they interleave.
        /// </summary>
        private static int CompareNodes(FileSystemNode x, FileSystemNode y)
        {
            // For example, a Dir "zeta" sorts before a File "alpha", and a Link "a" before a File
            // "b". String.Compare uses the current culture, not ordinal order.
            if (x.FileSystemNodeType == y.FileSystemNodeType ||
                ((x.FileSystemNodeType == FileSystemNodeType.File || x.FileSystemNodeType == FileSystemNodeType.Link) &&
                 (y.FileSystemNodeType == FileSystemNodeType.File || y.FileSystemNodeType == FileSystemNodeType.Link)))
            {
                return String.Compare(x.Name, y.Name);
            }

            if (x.FileSystemNodeType == FileSystemNodeType.Dir)
            {
                return -1;
            }
            return 1;
        }

        /// <summary>
        /// The cache must hold an entry for path; callers reach this only after IsWholePathCached
        /// or a successful fetch.
        /// </summary>
        private void PopulateListView(string path)
        {
            _lstFileSystemNodes.BeginUpdate();
            // Clearing also clears the selection, which is why the file name is blanked and the
            // list buttons are disabled further down.
            _lstFileSystemNodes.Items.Clear();

            foreach (var fsNode in _cachedFileSystem[path])
            {
                _lstFileSystemNodes.Items.Add(new FileSystemNodeListViewItem(fsNode));
            }

            _lstFileSystemNodes.EndUpdate();
            // Back and Forward are updated here, after AddToHistory has run, so they reflect the
            // new position.
            _btnBack.Enabled = CanGoBack();
            _btnForward.Enabled = CanGoForward();
            // Up needs a parent, so it is enabled only below the root. GetDepth assumes a node is
            // selected.
            _btnUp.Enabled = GetDepth() > 0;
            _cmbFileName.Text = String.Empty;
            UpdateListviewButtons(false);
        }

        /// <summary>
        /// Every level of path must be cached. Each level's children are rebuilt before the next
        /// level is looked up, so FindNodeByPath finds the next node even when the tree had only
        /// placeholders.
        /// </summary>
        private void PopulateTreeView(string path)
        {
            _treeView.BeginUpdate();
            // The leading "" makes the walk start at the root, so every ancestor is filled in
            // top-down: "/usr/lib" gives "/", "/usr", "/usr/lib".
            var treeNodes = new List<string>(path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries));
            treeNodes.Insert(0, "");
            var fullPath = String.Empty;

            foreach (var treeNodeName in treeNodes)
            {
                // Joining adds a doubled slash after the root ("/" + "/" + "usr" is "//usr"), so
                // it is collapsed to keep keys like "/usr" matching the cache.
                fullPath = fullPath + "/" + treeNodeName;
                fullPath = fullPath.Replace("//", "/");
                var treeNode = FindNodeByPath(fullPath);
                // Only folders become tree nodes; files and links appear only in the list.
                var childDirs = _cachedFileSystem[fullPath].Where(node => node.FileSystemNodeType == FileSystemNodeType.Dir);

                // A count of 1 may be the "*" placeholder, so the children are rebuilt; a folder
                // with exactly one real subfolder is rebuilt on every pass as well.
                if (treeNode.Nodes.Count != childDirs.Count() || treeNode.Nodes.Count == 1)
                {
                    // Clearing discards any grandchildren loaded under the old nodes. The new
                    // nodes come back collapsed, each with its "*" placeholder.
                    treeNode.Nodes.Clear();
                    foreach (var childDirNode in _cachedFileSystem[fullPath].Where(fsNode => fsNode.FileSystemNodeType == FileSystemNodeType.Dir))
                    {
                        treeNode.Nodes.Add(new FileSystemNodeTreeViewNode(childDirNode));
                    }
                }
            }
            _treeView.EndUpdate();
        }

        /// <summary>
        /// The combo lists the subfolders of the current folder, displayed by FullPath, and its
        /// text is set to the current path afterwards.
        /// </summary>
        private void PopulateCombo(string path)
        {
            // The combo holds FileSystemNode objects. Choosing one puts its FullPath into the
            // text, so Enter then navigates there.
            _cmbPath.Items.Clear();
            _cmbPath.DisplayMember = "FullPath";

            foreach (var fsNode in _cachedFileSystem[path].Where(fsNode => fsNode.FileSystemNodeType == FileSystemNodeType.Dir))
            {
                _cmbPath.Items.Add(fsNode);
            }

            // Text is set after the items so the typed path shows the current folder, not the
            // first subfolder.
            _cmbPath.Text = path;
        }

        /// <summary>
        /// Matches one segment per level by node text, starting at the root. It returns null as
        /// soon as a segment is not in the tree yet, and the root node for "/".
        /// </summary>
        protected TreeNode FindNodeByPath(string path)
        {
            // For "/usr/lib" the segments are "usr" and "lib", each compared with ==, so case
            // matters. With duplicate names the first match wins.
            var folders = path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
            var node = _treeView.Nodes[0];
            bool isChild = false;

            foreach (var folder in folders)
            {
                isChild = false;

                foreach (TreeNode child in node.Nodes)
                {
                    if (child.Text == folder)
                    {
                        node = child;
                        isChild = true;
                        break;
                    }
                }

                if (!isChild)
                {
                    return null;
                }
            }

            return node;

        }

        /// <summary>
        /// Every ancestor must be cached, not only the leaf, because PopulateTreeView reads the
        /// cache entry of each level from the root down.
        /// </summary>
        private bool IsWholePathCached(string path)
        {
            // For "/usr/lib" the keys checked are "/", "/usr" and "/usr/lib"; the first step joins
            // "" + '/' + "" into "/".
            var folders = new List<string>(path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries));
            var cachedKey = string.Empty;
            folders.Insert(0, "");
            foreach (var folder in folders)
            {
                cachedKey = String.Concat(cachedKey, '/', folder);
                // Joining after the root gives "//usr", which is collapsed to the cache form
                // "/usr".
                cachedKey = cachedKey.Replace("//", "/");
                if(!_cachedFileSystem.ContainsKey(cachedKey))
                {
                    return false;
                }
            }
            return true;
           
        }


        /// <summary>
        /// An absent value gives an empty string, and the constructor then falls back to the root.
        /// </summary>
        private static string GetLastPath()
        {
            // Opened read-only. A missing value leaves the empty string, which the constructor
            // treats as "start at the root".
            var lastPath = String.Empty;

            using (RegistryKey hklm = GetMyRoot(false))
            {
                if (hklm.GetValue(BrowserLastPath) != null)
                {
                    lastPath = (string)hklm.GetValue(BrowserLastPath);
                }
            }
            return lastPath;
        }

        /// <summary>
        /// Called only from _btnAction_Click with the FullPath of the tree's folder, for example
        /// "/" or "/home/u".
        /// </summary>
        private static void SaveToRegistryCurrentPath(string path)
        {
            using (RegistryKey hklm = GetMyRoot(true))
            {
                hklm.SetValue(BrowserLastPath, path);
            }
        }

        /// <summary>
        /// The key is never created here; if it is missing, both reading and saving the last path
        /// throw.
        /// </summary>
        private static RegistryKey GetMyRoot(bool writable)
        {
            // Registry.LocalMachine maps to HKEY_LOCAL_MACHINE; writable decides whether SetValue
            // is allowed on the returned key.
            RegistryKey hklm = Registry.LocalMachine.OpenSubKey(MyRootKey, writable);

            if (hklm == null)
            {
                throw new Exception("Unable to locate communication root registry key");
            }
            return hklm;
        }


        #endregion//TreeView Methods

        #region New Folder

        /// <summary>
        /// The list buttons are enabled while a list item is selected, and disabled when the tree
        /// gets focus or the list is refilled, since each of them acts on a list item.
        /// </summary>
        private void UpdateListviewButtons(bool isEnabled)
        {
            _btnNewFolder.Enabled = isEnabled;
            _btnTransferToHost.Enabled = isEnabled;
            _btnTransferFromHost.Enabled = isEnabled;
        }
        
        /// <summary>
        /// Only the selected folder's entry is dropped, so GotoPath finds the path incomplete and
        /// lists it again. Cached entries of its subfolders are kept.
        /// </summary>
        private void RefreshDirectories()
        {
            // Must be called with a tree node selected; Refresh and CreateNewFolder both act on
            // the tree's current folder.
            var node = (FileSystemNodeTreeViewNode) _treeView.SelectedNode;
            _treeView.BeginUpdate();
            // Collapse runs before the cache entry is removed, so any GotoPath that
            // _treeView_BeforeCollapse makes for this node still finds the node cached.
            node.Collapse();
            _cachedFileSystem.Remove(node.FileSystemNode.FullPath);
            // With the entry gone, GotoPath starts _worker to list the folder again. If _worker is
            // already busy, this call does nothing.
            GotoPath(node.FileSystemNode.FullPath);
            _treeView.EndUpdate();

        }
    
        /// <summary>
        /// A list item must be selected. Its Path is the folder it sits in, so the new folder is
        /// created in the folder being shown.
        /// </summary>
        void CreateNewFolder()
        {
            string folderName;
            // Display an input dialog box.
            if (InputBox.Show("New Folder Name", "", "Create", out folderName) == DialogResult.OK)
            {
                // SelectedItems[0] is the item whose selection enabled the button. The new folder
                // goes into that item's Path, its containing folder, even when the item is itself
                // a folder.
                var node = ((FileSystemNodeListViewItem) _lstFileSystemNodes.SelectedItems[0]).FileSystemNode;
                // Path.Combine joins with a backslash, so "/home/u" and "new" give "/home/u\new",
                // which the next line turns into "/home/u/new".
                var folderPath = System.IO.Path.Combine(node.Path, folderName);
                folderPath = folderPath.Replace("\\", "/");

                // Mkdir reports failure through its return value. On failure a message is shown
                // and no refresh happens.
                if (!_sftpConnection.Mkdir(folderPath))
                {
                    string msg = String.Format("Unable to create folder {0}", folderPath);
                    MessageBox.Show(msg, "VSBridge", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                // This relists the folder selected in the tree, which is the folder the list
                // shows, so the new folder appears in both views.
                RefreshDirectories();
            }
        }

        #endregion//New Folder

        #region Transfer

        /// <summary>
        /// Copies the selected remote item into a local folder; the tooltip calls the local PC the
        /// host. A list item must be selected.
        /// </summary>
        public void TransferToHost()
        {
            var folderDialog = new FolderBrowserDialog();

            if (folderDialog.ShowDialog() == DialogResult.OK)
            {
                string hostPath = folderDialog.SelectedPath;
                var node = ((FileSystemNodeListViewItem) _lstFileSystemNodes.SelectedItems[0]).FileSystemNode;
                // Passes the remote path, the entry's type and the chosen local folder to the
                // connection, which does the copying.
                _sftpConnection.TransferToHost(node.FullPath, node.LsEntry.GetNodeType(), hostPath);
            }
        }

        /// <summary>
        /// Sends the chosen local folder to the remote path of the selected list item. A list item
        /// must be selected.
        /// </summary>
        public void TransferFromHost()
        {
            var folderDialog = new FolderBrowserDialog();

            if (folderDialog.ShowDialog() == DialogResult.OK)
            {
                string hostPath = folderDialog.SelectedPath;
                var node = ((FileSystemNodeListViewItem) _lstFileSystemNodes.SelectedItems[0]).FileSystemNode;
                // The chosen local folder is the source, and the selected item's FullPath is the
                // remote destination.
                _sftpConnection.TransferFromHost(hostPath, node.FullPath);
            }
        }

        #endregion//Transfer

        #region History


        private void BeforeNavigatingHistory()
        {
            _isNavigatingHistory = true;
        }

        private void AfterNavigatingHistory()
        {
            _isNavigatingHistory = false;
        }

        /// <summary>
        /// _posSelectionHistory counts steps back from the newest entry. A new navigation drops the
        /// forward part: with [/, /a, /b, /c] at position 2 (showing /a), going to /x removes /b
        /// and /c, then appends /x. A path equal to the newest entry is not appended twice.
        /// </summary>
        private void AddToHistory(string path)
        {
            if (!_isNavigatingHistory)
            {
                if (_posSelectionHistory != 0)
                {
                    // For example, with Count 4 and position 2, RemoveRange(2, 2) drops the
                    // entries at indexes 2 and 3.
                    _selectionHistory.RemoveRange(_selectionHistory.Count - _posSelectionHistory, _posSelectionHistory);
                }
                _posSelectionHistory = 0;

                // Comparing only with the last entry lets a path return later in the history, but
                // never twice in a row.
                if (_selectionHistory.Count == 0 || _selectionHistory[_selectionHistory.Count - 1] != path)
                {
                    _selectionHistory.Add(path);
                }
            }
        }

        /// <summary>
        /// The flag makes AddToHistory ignore the GotoPath call, so stepping back does not truncate
        /// the forward entries.
        /// </summary>
        private void GoBack()
        {
            BeforeNavigatingHistory();
            // For example, with [/, /a, /b] at position 0, the position becomes 1 and the index is
            // 3 - 1 - 1 = 1, giving "/a". Callers must check CanGoBack first.
            _posSelectionHistory++;
            var path = _selectionHistory[_selectionHistory.Count - 1 - _posSelectionHistory];
            GotoPath(path);
            AfterNavigatingHistory();
        }

        private void GoForward()
        {
            BeforeNavigatingHistory();
            // For example, with [/, /a, /b] at position 1, the position becomes 0 and the index is
            // 3 - 1 - 0 = 2, giving "/b".
            _posSelectionHistory--;
            var path = _selectionHistory[_selectionHistory.Count - 1 - _posSelectionHistory];
            GotoPath(path);

            AfterNavigatingHistory();
        }

        private bool CanGoBack()
        {
            // Going back reads index Count - 2 - pos, which stays at or above zero only while pos
            // < Count - 1.
            return _posSelectionHistory < _selectionHistory.Count - 1;
        }

        private bool CanGoForward()
        {
            // A position above zero means newer entries remain after the one shown.
            return _posSelectionHistory > 0;
        }

        #endregion//History

        #region Async For Performance

        /// <summary>
        /// Runs on the worker thread. Each uncached directory from the root down is listed and
        /// stored under its own path, so levels fetched before a failure stay cached. The first
        /// failed listing stops the walk and reports IsSuccess false.
        /// </summary>
        private void AsyncRetrieveNodeList(Object sender, DoWorkEventArgs e)
        {
            List<ChannelSftp.LsEntry> ftpList;
            // The argument is the normalized path from GotoPath, or a tree node's FullPath when a
            // folder is expanded.
            string path = (String)e.Argument;
            var folders = new List<string>(path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries));
            var cachedKey = string.Empty;
            folders.Insert(0, "");
            // Both workers run this; one at a time uses the sftp channel and writes the cache.
            lock (_sync)
            {
                foreach (var folder in folders)
                {
                    cachedKey = String.Concat(cachedKey, '/', folder);
                    cachedKey = cachedKey.Replace("//", "/");

                    if (!_cachedFileSystem.ContainsKey(cachedKey))
                    {
                        // Each level's own key is listed, not the final target, so a missing
                        // middle folder fails there. For example, "/usr/x/lib" stops at "/usr/x".
                        if (!_sftpConnection.GetFileList(cachedKey, out ftpList))
                        {
                            Console.WriteLine("Failed to get file List");
                            e.Result = new AsyncResult(path, false);
                            return;
                        }
                        var fileSystemNodes = new List<FileSystemNode>();
                        foreach (ChannelSftp.LsEntry entry in ftpList)
                        {
                            // The "." and ".." entries are dropped so they never appear as folders in
                            // the tree or list.
                            if (entry.getFilename() != "." && entry.getFilename() != "..")
                            {
                                // The filter returns true to exclude an entry; with no filter every
                                // entry is kept. Cached lists are therefore already filtered.
                                if (FilterDelegate == null || !FilterDelegate(entry))
                                {
                                    fileSystemNodes.Add(new FileSystemNode(entry, cachedKey));
                                }
                            }
                        }
                        // Sorting before storing means the list, tree and combo all show folders
                        // first without sorting again.
                        fileSystemNodes.Sort(CompareNodes);
                        _cachedFileSystem[cachedKey] = fileSystemNodes;
                    }
                }
            }

            // Success is reported only when the loop finished, meaning every level from the root
            // to path is now cached.
            e.Result = new AsyncResult(path, true);
        }

        private void OnAsyncRetrieveNodeListFinishedForDblClickFolder(Object sender, RunWorkerCompletedEventArgs e)
        {
            // PopulateTreeView must run before FindNodeByPath, because the target node does not
            // exist in the tree until its ancestors are filled. Setting SelectedNode raises
            // AfterSelect, which calls GotoPath again; the path is cached by then, so that call
            // takes the synchronous branch.
            if (e.Result != null && ((AsyncResult)e.Result).IsSuccess)
            {
                AsyncResult result = (AsyncResult)e.Result;
                // The path enters the history before PopulateListView runs, so Back and Forward
                // are enabled from the updated list.
                AddToHistory(result.Path);
                PopulateTreeView(result.Path);
                var treeNode = FindNodeByPath(result.Path);
                _treeView.SelectedNode = treeNode;
                PopulateListView(result.Path);
                PopulateCombo(result.Path);
                treeNode.Expand();
            }
            else if (e.Result != null && ((AsyncResult)e.Result).Path != null)
            {
                // When nothing is selected yet, as when a saved last path no longer exists, the
                // root is shown so the dialog is not left empty.
                if (_treeView.SelectedNode == null)
                { GotoPath("/"); }
                // The worker is no longer busy here, so the GotoPath("/") above can run. If the
                // root was listed before the failure, "/" is cached and shown at once.
                AsyncResult result = (AsyncResult)e.Result;
                string message = String.Format("Connot find '{0}'.Make sure the path is correct.", result.Path);
                MessageBox.Show(message, "VSBridge", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// _workerCollapse is started from _treeView_BeforeExpand. Expand is called again after
        /// filling, because that handler removed the placeholder while the listing loaded.
        /// </summary>
        private void OnAsyncRetrieveNodeListFinishedForCollapse(Object sender, RunWorkerCompletedEventArgs e)
        {
            // On failure nothing is shown. The folder is left without child nodes, because
            // _treeView_BeforeExpand already removed its placeholder.
            if (e.Result != null && ((AsyncResult)e.Result).IsSuccess)
            {
                AsyncResult result = (AsyncResult)e.Result;
                // PopulateTreeView walks from the root down, so the expanded folder gets one node
                // per subfolder, each with its own placeholder.
                PopulateTreeView(result.Path);
                var treeNode = FindNodeByPath(result.Path);
                treeNode.Expand();
            }
        }

        #endregion//Async For Performance

        #region Event Handlers

        /// <summary>
        /// Selecting the tree node raises AfterSelect, which performs the navigation. For a file,
        /// the result properties are set before _btnAction_Click closes the dialog.
        /// </summary>
        private void _lstFileSystemNodes_ItemActivate(object sender, EventArgs e)
        {
            // The designer turns MultiSelect off, so at most one item is selected and index 0 is
            // the activated one.
            var item = (FileSystemNodeListViewItem)_lstFileSystemNodes.SelectedItems[0];
            if (item.FileSystemNode.FileSystemNodeType == FileSystemNodeType.Dir)
            {
                var treeNode = FindNodeByPath(item.FileSystemNode.FullPath);
                _treeView.SelectedNode = treeNode;
            }
            else
            {
                _cmbFileName.Text = item.FileSystemNode.Name;
                DialogResult = DialogResult.OK;
                // Path.Combine adds a backslash: "/home/u" and "a.txt" give "/home/u\a.txt", which
                // the next line turns into "/home/u/a.txt". With Path "/" no separator is added,
                // giving "/a.txt".
                FullPath = System.IO.Path.Combine(item.FileSystemNode.Path, item.FileSystemNode.Name);
                FullPath = FullPath.Replace('\\', '/');
                Path = item.FileSystemNode.Path;
                FileName = item.FileSystemNode.Name;
                // If IsValid refuses, the dialog stays open, but DialogResult and the three result
                // properties are already set.
                _btnAction_Click(this, EventArgs.Empty);
            }
        }

        private void _btnUp_Click(object sender, EventArgs e)
        {
            // The root has no parent, so Up does nothing there; PopulateListView also disables the
            // button at depth 0.
            if (_treeView.SelectedNode.Parent != null)
            {
                var selectedNode = (FileSystemNodeTreeViewNode)_treeView.SelectedNode.Parent;
                GotoPath(selectedNode.FileSystemNode.FullPath);
            }
        }

        private void _btnBack_Click(object sender, EventArgs e)
        {
            GoBack();
        }

        private void _btnForward_Click(object sender, EventArgs e)
        {
            GoForward();
        }

        /// <summary>
        /// Subclasses override this to veto the action button; the base class always accepts.
        /// </summary>
        protected virtual bool IsValid()
        {
            return true;
        }

        /// <summary>
        /// The folder selected in the tree, not the chosen file, is saved as the last path.
        /// </summary>
        private void _btnAction_Click(object sender, EventArgs e)
        {
            if (IsValid())
            {
                var treeSelectedNode = (FileSystemNodeTreeViewNode)_treeView.SelectedNode;
                // The tree's current folder is saved, so a file chosen from the list is not
                // stored; the next opening starts at the folder that held it.
                SaveToRegistryCurrentPath(treeSelectedNode.FileSystemNode.FullPath);
                DialogResult = DialogResult.OK;
                Close();
            }
        }

        private void _treeView_BeforeExpand(object sender, TreeViewCancelEventArgs e)
        {
            // Only a node whose single child is the placeholder is treated as unloaded; a loaded
            // folder expands from its existing nodes without a fetch.
            if (e.Node.Nodes.Count == 1 && e.Node.Nodes[0].Text == "*")
            {
                // One folder is listed at a time; while another loads, this one stays closed with
                // its placeholder and can be expanded again.
                if (_workerCollapse.IsBusy)
                {
                    e.Cancel = true;
                    return;
                }
                // Without the placeholder the node no longer counts as unloaded, so a second
                // expand before the fetch ends does not start another listing.
                e.Node.Nodes.Clear();
                var node = ((FileSystemNodeTreeViewNode)e.Node);
                _workerCollapse.RunWorkerAsync(node.FileSystemNode.FullPath);
            }
        }

        /// <summary>
        /// If the selection lies inside the subtree being collapsed, the view moves to the
        /// collapsing folder so the selected node does not become hidden.
        /// </summary>
        private void _treeView_BeforeCollapse(object sender, TreeViewCancelEventArgs e)
        {
            // The walk starts at the selected node itself, so collapsing the selected folder
            // counts too. For example, with "/usr/lib" selected, collapsing "/usr" matches at the
            // parent step.
            var selectedNodeParent = _treeView.SelectedNode;
            bool isChild = false;

            while (selectedNodeParent != null)
            {
                if (selectedNodeParent == e.Node)
                {
                    isChild = true;
                    break;
                }
                selectedNodeParent = selectedNodeParent.Parent;
            }

            if (isChild)
            {
                // This navigates to the collapsing folder, and its node becomes the selection.
                GotoPath(((FileSystemNodeTreeViewNode)e.Node).FileSystemNode.FullPath);
            }
        }

        private void _treeView_BeforeSelect(object sender, TreeViewCancelEventArgs e)
        {
         
        }

        private void _treeView_AfterSelect(object sender, TreeViewEventArgs e)
        {
            var selectedNode = (FileSystemNodeTreeViewNode)e.Node;
            // Every change of selection, whether from the user or from code such as GotoPath, goes
            // through here, so setting SelectedNode is how the code navigates.
            GotoPath(selectedNode.FileSystemNode.FullPath);
        }

        private void _btnRefresh_Click(object sender, EventArgs e)
        {
            RefreshDirectories();
        }

        private void _btnCancel_Click(object sender, EventArgs e)
        {
            // The designer gives this button DialogResult.Cancel, so the dialog closes with
            // Cancel.
            Close();
        }

        /// <summary>
        /// Returning true keeps Enter from reaching the AcceptButton and keeps Tab from moving
        /// focus. Enter navigates to the typed path and closes the dropdown. The first
        /// Tab opens the dropdown; later Tabs move to the next item and stop at the
        /// last.
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Only keys pressed while the path combo has focus are handled; all others go to the
            // base class, so Enter elsewhere reaches the AcceptButton.
            if (keyData == Keys.Enter  && _cmbPath.Focused)
            {
                GotoPath(_cmbPath.Text);
                _cmbPath.DroppedDown = false;
                return true; // indicate that you handled this keystroke
            }

            if (keyData == Keys.Tab && _cmbPath.Focused && !_isCmbDroppedDown)
            {
                _cmbPath.DroppedDown = true;
                return true; // indicate that you handled this keystroke
            }

            if (keyData == Keys.Tab && _cmbPath.Focused && _isCmbDroppedDown)
            {
                // SelectedIndex starts at -1, so the first Tab after the dropdown opens picks item
                // 0; the check stops it at Count - 1.
                if (_cmbPath.SelectedIndex < _cmbPath.Items.Count - 1)
                {
                    _cmbPath.SelectedIndex += 1;
                }
                return true; // indicate that you handled this keystroke

            }
            return base.ProcessCmdKey(ref msg, keyData);
        }
        
        private void _cmbPath_DropDown(object sender, EventArgs e)
        {
            _isCmbDroppedDown = true;
        }

        private void _cmbPath_DropDownClosed(object sender, EventArgs e)
        {
            _isCmbDroppedDown = false;
        }

        private void _lstFileSystemNodes_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
        {
            UpdateListviewButtons(_lstFileSystemNodes.SelectedItems.Count > 0);
            // Selecting a folder leaves the file name as it was; only files and links fill it.
            if (_lstFileSystemNodes.SelectedItems.Count == 1)
            {
                var item = (FileSystemNodeListViewItem)_lstFileSystemNodes.SelectedItems[0];
                var node = item.FileSystemNode;
                
                if (node.FileSystemNodeType == FileSystemNodeType.File || node.FileSystemNodeType == FileSystemNodeType.Link)
                {
                    _cmbFileName.Text = node.Name;
                }
            }
        }

        /// <summary>
        /// Raised by base.OnLoad, so this does not run when OnLoad closes a dialog that failed to
        /// connect.
        /// </summary>
        private void UnixBrowserDialog_Load(object sender, EventArgs e)
        {
            _lstFileSystemNodes.Focus();
        }

        private void _lstFileSystemNodes_Enter(object sender, EventArgs e)
        {
            // Entering the list re-enables the item buttons only if an item is still selected.
            UpdateListviewButtons(_lstFileSystemNodes.SelectedItems.Count > 0);
        }

        private void _treeView_Enter(object sender, EventArgs e)
        {
            // The buttons act on list items, so they are disabled while the tree has focus.
            UpdateListviewButtons(false);
        }

        private void BtnNewFolder_Click(object sender, EventArgs e)
        {
            CreateNewFolder();
        }

        private void BtnTransferToHost_Click(object sender, EventArgs e)
        {
            TransferToHost();
        }

        private void BtnTransferFromHost_Click(object sender, EventArgs e)
        {
            TransferFromHost();
        }

        #endregion//Event Handlers


        #region Designer Generated Code
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components;
        /// <summary>
        /// Holds the hover texts for the toolbar buttons.
        /// </summary>
        private ToolTip _toolTip;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // The components container owns the image list and the tooltip, and disposing it
            // releases them with the form.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        /// <summary>
        /// Builds the layout. The list columns are Name, Size, Date and Permissions, the order
        /// FileSystemNodeListViewItem adds its subitems in. The imageList1 keys Dir, File and Link
        /// match the FileSystemNodeType names used as image keys. AcceptButton is _btnAction,
        /// CancelButton is _btnCancel, and KeyPreview is on.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(UnixBrowserDialog));
            this._lstFileSystemNodes = new System.Windows.Forms.ListView();
            this.ColumnName = new System.Windows.Forms.ColumnHeader();
            this.ColumnSize = new System.Windows.Forms.ColumnHeader();
            this.ColumnDate = new System.Windows.Forms.ColumnHeader();
            this.ColumnPermissions = new System.Windows.Forms.ColumnHeader();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this._cmbPath = new System.Windows.Forms.ComboBox();
            this._btnAction = new System.Windows.Forms.Button();
            this._btnCancel = new System.Windows.Forms.Button();
            this._pnlTop = new System.Windows.Forms.Panel();
            this._pnlCombo = new System.Windows.Forms.Panel();
            this._btnTransferFromHost = new System.Windows.Forms.Button();
            this._btnTransferToHost = new System.Windows.Forms.Button();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this._btnNewFolder = new System.Windows.Forms.Button();
            this._btnUp = new System.Windows.Forms.Button();
            this._btnRefresh = new System.Windows.Forms.Button();
            this._pnlButtons = new System.Windows.Forms.Panel();
            this._btnForward = new System.Windows.Forms.Button();
            this._btnBack = new System.Windows.Forms.Button();
            this._lblTop = new System.Windows.Forms.Label();
            this._lblDown = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this._lblLeft = new System.Windows.Forms.Label();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this._treeView = new System.Windows.Forms.TreeView();
            this.label2 = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this._pnlFolderDetails = new System.Windows.Forms.Panel();
            this._txtFolder = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this._pnlFileDetails = new System.Windows.Forms.Panel();
            this._lblObjectName = new System.Windows.Forms.Label();
            this._cmbFileFilter = new System.Windows.Forms.ComboBox();
            this._cmbFileName = new System.Windows.Forms.ComboBox();
            this._toolTip = new System.Windows.Forms.ToolTip(this.components);
            this._pnlTop.SuspendLayout();
            this._pnlCombo.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this._pnlButtons.SuspendLayout();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.panel1.SuspendLayout();
            this._pnlFolderDetails.SuspendLayout();
            this._pnlFileDetails.SuspendLayout();
            this.SuspendLayout();
            // 
            // _lstFileSystemNodes
            // 
            this._lstFileSystemNodes.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.ColumnName,
            this.ColumnSize,
            this.ColumnDate,
            this.ColumnPermissions});
            this._lstFileSystemNodes.Dock = System.Windows.Forms.DockStyle.Fill;
            this._lstFileSystemNodes.FullRowSelect = true;
            this._lstFileSystemNodes.HideSelection = false;
            this._lstFileSystemNodes.Location = new System.Drawing.Point(0, 0);
            this._lstFileSystemNodes.MultiSelect = false;
            this._lstFileSystemNodes.Name = "_lstFileSystemNodes";
            this._lstFileSystemNodes.Size = new System.Drawing.Size(491, 289);
            this._lstFileSystemNodes.SmallImageList = this.imageList1;
            this._lstFileSystemNodes.TabIndex = 2;
            this._lstFileSystemNodes.UseCompatibleStateImageBehavior = false;
            this._lstFileSystemNodes.View = System.Windows.Forms.View.Details;
            this._lstFileSystemNodes.ItemActivate += new System.EventHandler(this._lstFileSystemNodes_ItemActivate);
            this._lstFileSystemNodes.Enter += new System.EventHandler(this._lstFileSystemNodes_Enter);
            this._lstFileSystemNodes.ItemSelectionChanged += new System.Windows.Forms.ListViewItemSelectionChangedEventHandler(this._lstFileSystemNodes_ItemSelectionChanged);
            // 
            // ColumnName
            // 
            this.ColumnName.Text = "Name";
            this.ColumnName.Width = 224;
            // 
            // ColumnSize
            // 
            this.ColumnSize.Text = "Size";
            this.ColumnSize.Width = 56;
            // 
            // ColumnDate
            // 
            this.ColumnDate.Text = "Date";
            this.ColumnDate.Width = 143;
            // 
            // ColumnPermissions
            // 
            this.ColumnPermissions.Text = "Permissions";
            this.ColumnPermissions.Width = 120;
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "Dir");
            this.imageList1.Images.SetKeyName(1, "File");
            this.imageList1.Images.SetKeyName(2, "Link");
            // 
            // _cmbPath
            // 
            this._cmbPath.Dock = System.Windows.Forms.DockStyle.Fill;
            this._cmbPath.FormattingEnabled = true;
            this._cmbPath.Location = new System.Drawing.Point(28, 0);
            this._cmbPath.Name = "_cmbPath";
            this._cmbPath.Size = new System.Drawing.Size(553, 21);
            this._cmbPath.TabIndex = 0;
            this._cmbPath.DropDownClosed += new System.EventHandler(this._cmbPath_DropDownClosed);
            this._cmbPath.DropDown += new System.EventHandler(this._cmbPath_DropDown);
            // 
            // _btnAction
            // 
            this._btnAction.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this._btnAction.Location = new System.Drawing.Point(586, 6);
            this._btnAction.Name = "_btnAction";
            this._btnAction.Size = new System.Drawing.Size(73, 21);
            this._btnAction.TabIndex = 4;
            this._btnAction.Text = "button1";
            this._btnAction.UseVisualStyleBackColor = true;
            this._btnAction.Click += new System.EventHandler(this._btnAction_Click);
            // 
            // _btnCancel
            // 
            this._btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this._btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this._btnCancel.Location = new System.Drawing.Point(665, 6);
            this._btnCancel.Name = "_btnCancel";
            this._btnCancel.Size = new System.Drawing.Size(73, 21);
            this._btnCancel.TabIndex = 5;
            this._btnCancel.Text = "Cancel";
            this._btnCancel.UseVisualStyleBackColor = true;
            this._btnCancel.Click += new System.EventHandler(this._btnCancel_Click);
            // 
            // _pnlTop
            // 
            this._pnlTop.Controls.Add(this._pnlCombo);
            this._pnlTop.Controls.Add(this._pnlButtons);
            this._pnlTop.Controls.Add(this._lblTop);
            this._pnlTop.Controls.Add(this._lblDown);
            this._pnlTop.Controls.Add(this.label1);
            this._pnlTop.Controls.Add(this._lblLeft);
            this._pnlTop.Dock = System.Windows.Forms.DockStyle.Top;
            this._pnlTop.Location = new System.Drawing.Point(0, 0);
            this._pnlTop.Name = "_pnlTop";
            this._pnlTop.Size = new System.Drawing.Size(742, 26);
            this._pnlTop.TabIndex = 13;
            // 
            // _pnlCombo
            // 
            this._pnlCombo.Controls.Add(this._cmbPath);
            this._pnlCombo.Controls.Add(this._btnTransferFromHost);
            this._pnlCombo.Controls.Add(this._btnTransferToHost);
            this._pnlCombo.Controls.Add(this.pictureBox1);
            this._pnlCombo.Controls.Add(this._btnNewFolder);
            this._pnlCombo.Controls.Add(this._btnUp);
            this._pnlCombo.Controls.Add(this._btnRefresh);
            this._pnlCombo.Dock = System.Windows.Forms.DockStyle.Fill;
            this._pnlCombo.Location = new System.Drawing.Point(55, 1);
            this._pnlCombo.Name = "_pnlCombo";
            this._pnlCombo.Size = new System.Drawing.Size(686, 24);
            this._pnlCombo.TabIndex = 5;
            // 
            // _btnTransferFromHost
            // 
            this._btnTransferFromHost.Dock = System.Windows.Forms.DockStyle.Right;
            this._btnTransferFromHost.FlatAppearance.BorderSize = 0;
            this._btnTransferFromHost.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this._btnTransferFromHost.Image = ((System.Drawing.Image)(resources.GetObject("_btnTransferFromHost.Image")));
            this._btnTransferFromHost.Location = new System.Drawing.Point(581, 0);
            this._btnTransferFromHost.Name = "_btnTransferFromHost";
            this._btnTransferFromHost.Size = new System.Drawing.Size(21, 24);
            this._btnTransferFromHost.TabIndex = 16;
            this._toolTip.SetToolTip(this._btnTransferFromHost, "Transfer from Host to Target");
            this._btnTransferFromHost.UseVisualStyleBackColor = true;
            this._btnTransferFromHost.Click += new System.EventHandler(this.BtnTransferFromHost_Click);
            // 
            // _btnTransferToHost
            // 
            this._btnTransferToHost.Dock = System.Windows.Forms.DockStyle.Right;
            this._btnTransferToHost.FlatAppearance.BorderSize = 0;
            this._btnTransferToHost.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this._btnTransferToHost.Image = ((System.Drawing.Image)(resources.GetObject("_btnTransferToHost.Image")));
            this._btnTransferToHost.Location = new System.Drawing.Point(602, 0);
            this._btnTransferToHost.Name = "_btnTransferToHost";
            this._btnTransferToHost.Size = new System.Drawing.Size(21, 24);
            this._btnTransferToHost.TabIndex = 14;
            this._toolTip.SetToolTip(this._btnTransferToHost, "Transfer from Target to Host");
            this._btnTransferToHost.UseVisualStyleBackColor = true;
            this._btnTransferToHost.Click += new System.EventHandler(this.BtnTransferToHost_Click);
            // 
            // pictureBox1
            // 
            this.pictureBox1.Dock = System.Windows.Forms.DockStyle.Left;
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.Location = new System.Drawing.Point(0, 0);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(28, 24);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.pictureBox1.TabIndex = 4;
            this.pictureBox1.TabStop = false;
            // 
            // _btnNewFolder
            // 
            this._btnNewFolder.Dock = System.Windows.Forms.DockStyle.Right;
            this._btnNewFolder.FlatAppearance.BorderSize = 0;
            this._btnNewFolder.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this._btnNewFolder.Image = ((System.Drawing.Image)(resources.GetObject("_btnNewFolder.Image")));
            this._btnNewFolder.Location = new System.Drawing.Point(623, 0);
            this._btnNewFolder.Name = "_btnNewFolder";
            this._btnNewFolder.Size = new System.Drawing.Size(21, 24);
            this._btnNewFolder.TabIndex = 15;
            this._toolTip.SetToolTip(this._btnNewFolder, "Create new folder");
            this._btnNewFolder.UseVisualStyleBackColor = true;
            this._btnNewFolder.Click += new System.EventHandler(this.BtnNewFolder_Click);
            // 
            // _btnUp
            // 
            this._btnUp.Dock = System.Windows.Forms.DockStyle.Right;
            this._btnUp.FlatAppearance.BorderSize = 0;
            this._btnUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this._btnUp.Image = ((System.Drawing.Image)(resources.GetObject("_btnUp.Image")));
            this._btnUp.Location = new System.Drawing.Point(644, 0);
            this._btnUp.Name = "_btnUp";
            this._btnUp.Size = new System.Drawing.Size(21, 24);
            this._btnUp.TabIndex = 12;
            this._toolTip.SetToolTip(this._btnUp, "Up");
            this._btnUp.UseVisualStyleBackColor = true;
            this._btnUp.Click += new System.EventHandler(this._btnUp_Click);
            // 
            // _btnRefresh
            // 
            this._btnRefresh.Dock = System.Windows.Forms.DockStyle.Right;
            this._btnRefresh.FlatAppearance.BorderSize = 0;
            this._btnRefresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this._btnRefresh.Image = ((System.Drawing.Image)(resources.GetObject("_btnRefresh.Image")));
            this._btnRefresh.Location = new System.Drawing.Point(665, 0);
            this._btnRefresh.Name = "_btnRefresh";
            this._btnRefresh.Size = new System.Drawing.Size(21, 24);
            this._btnRefresh.TabIndex = 13;
            this._toolTip.SetToolTip(this._btnRefresh, "Refresh");
            this._btnRefresh.UseVisualStyleBackColor = true;
            this._btnRefresh.Click += new System.EventHandler(this._btnRefresh_Click);
            // 
            // _pnlButtons
            // 
            this._pnlButtons.Controls.Add(this._btnForward);
            this._pnlButtons.Controls.Add(this._btnBack);
            this._pnlButtons.Dock = System.Windows.Forms.DockStyle.Left;
            this._pnlButtons.Location = new System.Drawing.Point(1, 1);
            this._pnlButtons.Name = "_pnlButtons";
            this._pnlButtons.Size = new System.Drawing.Size(54, 24);
            this._pnlButtons.TabIndex = 4;
            // 
            // _btnForward
            // 
            this._btnForward.Dock = System.Windows.Forms.DockStyle.Left;
            this._btnForward.FlatAppearance.BorderSize = 0;
            this._btnForward.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this._btnForward.ForeColor = System.Drawing.Color.DarkRed;
            this._btnForward.Image = ((System.Drawing.Image)(resources.GetObject("_btnForward.Image")));
            this._btnForward.Location = new System.Drawing.Point(25, 0);
            this._btnForward.Name = "_btnForward";
            this._btnForward.Size = new System.Drawing.Size(25, 24);
            this._btnForward.TabIndex = 12;
            this._toolTip.SetToolTip(this._btnForward, "Forward");
            this._btnForward.UseVisualStyleBackColor = true;
            this._btnForward.Click += new System.EventHandler(this._btnForward_Click);
            // 
            // _btnBack
            // 
            this._btnBack.Dock = System.Windows.Forms.DockStyle.Left;
            this._btnBack.FlatAppearance.BorderSize = 0;
            this._btnBack.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this._btnBack.ForeColor = System.Drawing.Color.DarkRed;
            this._btnBack.Image = ((System.Drawing.Image)(resources.GetObject("_btnBack.Image")));
            this._btnBack.Location = new System.Drawing.Point(0, 0);
            this._btnBack.Name = "_btnBack";
            this._btnBack.Size = new System.Drawing.Size(25, 24);
            this._btnBack.TabIndex = 11;
            this._toolTip.SetToolTip(this._btnBack, "Back");
            this._btnBack.UseVisualStyleBackColor = true;
            this._btnBack.Click += new System.EventHandler(this._btnBack_Click);
            // 
            // _lblTop
            // 
            this._lblTop.BackColor = System.Drawing.SystemColors.ButtonHighlight;
            this._lblTop.Dock = System.Windows.Forms.DockStyle.Top;
            this._lblTop.Location = new System.Drawing.Point(1, 0);
            this._lblTop.Name = "_lblTop";
            this._lblTop.Size = new System.Drawing.Size(740, 1);
            this._lblTop.TabIndex = 3;
            // 
            // _lblDown
            // 
            this._lblDown.BackColor = System.Drawing.SystemColors.ButtonHighlight;
            this._lblDown.Dock = System.Windows.Forms.DockStyle.Bottom;
            this._lblDown.Location = new System.Drawing.Point(1, 25);
            this._lblDown.Name = "_lblDown";
            this._lblDown.Size = new System.Drawing.Size(740, 1);
            this._lblDown.TabIndex = 2;
            // 
            // label1
            // 
            this.label1.BackColor = System.Drawing.SystemColors.ButtonHighlight;
            this.label1.Dock = System.Windows.Forms.DockStyle.Right;
            this.label1.Location = new System.Drawing.Point(741, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(1, 26);
            this.label1.TabIndex = 1;
            // 
            // _lblLeft
            // 
            this._lblLeft.BackColor = System.Drawing.SystemColors.ButtonHighlight;
            this._lblLeft.Dock = System.Windows.Forms.DockStyle.Left;
            this._lblLeft.Location = new System.Drawing.Point(0, 0);
            this._lblLeft.Name = "_lblLeft";
            this._lblLeft.Size = new System.Drawing.Size(1, 26);
            this._lblLeft.TabIndex = 0;
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.Location = new System.Drawing.Point(0, 26);
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this._treeView);
            this.splitContainer1.Panel1.Controls.Add(this.label2);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this._lstFileSystemNodes);
            this.splitContainer1.Size = new System.Drawing.Size(742, 289);
            this.splitContainer1.SplitterDistance = 247;
            this.splitContainer1.TabIndex = 14;
            // 
            // _treeView
            // 
            this._treeView.Dock = System.Windows.Forms.DockStyle.Fill;
            this._treeView.HideSelection = false;
            this._treeView.ImageIndex = 0;
            this._treeView.ImageList = this.imageList1;
            this._treeView.Location = new System.Drawing.Point(0, 20);
            this._treeView.Name = "_treeView";
            this._treeView.SelectedImageIndex = 0;
            this._treeView.Size = new System.Drawing.Size(247, 269);
            this._treeView.TabIndex = 0;
            this._treeView.BeforeExpand += new System.Windows.Forms.TreeViewCancelEventHandler(this._treeView_BeforeExpand);
            this._treeView.BeforeCollapse += new System.Windows.Forms.TreeViewCancelEventHandler(this._treeView_BeforeCollapse);
            this._treeView.Enter += new System.EventHandler(this._treeView_Enter);
            this._treeView.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this._treeView_AfterSelect);
            this._treeView.BeforeSelect += new System.Windows.Forms.TreeViewCancelEventHandler(this._treeView_BeforeSelect);
            // 
            // label2
            // 
            this.label2.BackColor = System.Drawing.SystemColors.ActiveCaption;
            this.label2.Dock = System.Windows.Forms.DockStyle.Top;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.ForeColor = System.Drawing.SystemColors.ActiveCaptionText;
            this.label2.Location = new System.Drawing.Point(0, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(247, 20);
            this.label2.TabIndex = 1;
            this.label2.Text = "Folders:";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this._btnAction);
            this.panel1.Controls.Add(this._btnCancel);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 389);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(742, 34);
            this.panel1.TabIndex = 15;
            // 
            // _pnlFolderDetails
            // 
            this._pnlFolderDetails.Controls.Add(this._txtFolder);
            this._pnlFolderDetails.Controls.Add(this.label3);
            this._pnlFolderDetails.Dock = System.Windows.Forms.DockStyle.Bottom;
            this._pnlFolderDetails.Location = new System.Drawing.Point(0, 352);
            this._pnlFolderDetails.Name = "_pnlFolderDetails";
            this._pnlFolderDetails.Size = new System.Drawing.Size(742, 37);
            this._pnlFolderDetails.TabIndex = 16;
            // 
            // _txtFolder
            // 
            this._txtFolder.Location = new System.Drawing.Point(247, 8);
            this._txtFolder.Name = "_txtFolder";
            this._txtFolder.Size = new System.Drawing.Size(492, 20);
            this._txtFolder.TabIndex = 14;
            // 
            // label3
            // 
            this.label3.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(202, 11);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(39, 13);
            this.label3.TabIndex = 13;
            this.label3.Text = "Folder:";
            // 
            // _pnlFileDetails
            // 
            this._pnlFileDetails.Controls.Add(this._lblObjectName);
            this._pnlFileDetails.Controls.Add(this._cmbFileFilter);
            this._pnlFileDetails.Controls.Add(this._cmbFileName);
            this._pnlFileDetails.Dock = System.Windows.Forms.DockStyle.Bottom;
            this._pnlFileDetails.Location = new System.Drawing.Point(0, 315);
            this._pnlFileDetails.Name = "_pnlFileDetails";
            this._pnlFileDetails.Size = new System.Drawing.Size(742, 37);
            this._pnlFileDetails.TabIndex = 17;
            // 
            // _lblObjectName
            // 
            this._lblObjectName.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this._lblObjectName.AutoSize = true;
            this._lblObjectName.Location = new System.Drawing.Point(185, 13);
            this._lblObjectName.Name = "_lblObjectName";
            this._lblObjectName.Size = new System.Drawing.Size(57, 13);
            this._lblObjectName.TabIndex = 11;
            this._lblObjectName.Text = "File Name:";
            // 
            // _cmbFileFilter
            // 
            this._cmbFileFilter.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this._cmbFileFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this._cmbFileFilter.FormattingEnabled = true;
            this._cmbFileFilter.Items.AddRange(new object[] {
            "Any(*.*)"});
            this._cmbFileFilter.Location = new System.Drawing.Point(583, 10);
            this._cmbFileFilter.Name = "_cmbFileFilter";
            this._cmbFileFilter.Size = new System.Drawing.Size(155, 21);
            this._cmbFileFilter.TabIndex = 10;
            // 
            // _cmbFileName
            // 
            this._cmbFileName.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this._cmbFileName.FormattingEnabled = true;
            this._cmbFileName.Location = new System.Drawing.Point(248, 10);
            this._cmbFileName.Name = "_cmbFileName";
            this._cmbFileName.Size = new System.Drawing.Size(329, 21);
            this._cmbFileName.TabIndex = 9;
            // 
            // UnixBrowserDialog
            // 
            this.AcceptButton = this._btnAction;
            this.CancelButton = this._btnCancel;
            this.ClientSize = new System.Drawing.Size(742, 423);
            this.Controls.Add(this.splitContainer1);
            this.Controls.Add(this._pnlFileDetails);
            this.Controls.Add(this._pnlFolderDetails);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this._pnlTop);
            this.HelpButton = true;
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "UnixBrowserDialog";
            this.ShowIcon = false;
            this.Load += new System.EventHandler(this.UnixBrowserDialog_Load);
            this._pnlTop.ResumeLayout(false);
            this._pnlCombo.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this._pnlButtons.ResumeLayout(false);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            this.panel1.ResumeLayout(false);
            this._pnlFolderDetails.ResumeLayout(false);
            this._pnlFolderDetails.PerformLayout();
            this._pnlFileDetails.ResumeLayout(false);
            this._pnlFileDetails.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion//Designer Generated Code

        #region UI Controls

        /// <summary>
        /// The form's AcceptButton. A click saves the tree's folder and closes with OK once IsValid
        /// agrees.
        /// </summary>
        protected Button _btnAction;
        private Button _btnCancel;
        
        protected Panel _pnlFolderDetails;
        protected TextBox _txtFolder;
        private Label label3;
        
        protected Panel _pnlFileDetails;
        private Label _lblObjectName;
        private ComboBox _cmbFileFilter;
        /// <summary>
        /// Shows the name of the selected file or link. PopulateListView clears it each time the
        /// list is refilled.
        /// </summary>
        protected ComboBox _cmbFileName;
        
        /// <summary>
        /// The first node is always the root created in the three-argument constructor, and every
        /// navigation selects a node here.
        /// </summary>
        protected TreeView _treeView;
        private Label label2;

        private ColumnHeader ColumnName;
        private ColumnHeader ColumnSize;
        private ColumnHeader ColumnDate;
        private ColumnHeader ColumnPermissions;
        /// <summary>
        /// Holds FileSystemNodeListViewItem rows for the current folder only; PopulateListView
        /// rebuilds it from the cache.
        /// </summary>
        protected ListView _lstFileSystemNodes;

        private Panel _pnlTop;
        protected Label _lblTop;
        private Label _lblDown;
        private Label label1;
        private Label _lblLeft;

        private Panel _pnlCombo;
        private PictureBox pictureBox1;
        private Button _btnUp;

        private Panel _pnlButtons;
        private Button _btnBack;
        private Button _btnForward;
        private SplitContainer splitContainer1;
        private Panel panel1;
        private Button _btnRefresh;
        /// <summary>
        /// Lists the current folder's subfolders and also accepts a typed path, which Enter sends
        /// to GotoPath.
        /// </summary>
        private ComboBox _cmbPath;
        private Button _btnNewFolder;
        private Button _btnTransferToHost;
        private Button _btnTransferFromHost;
        /// <summary>
        /// Its key names Dir, File and Link must stay equal to the FileSystemNodeType names, since
        /// those names are used as image keys.
        /// </summary>
        private ImageList imageList1;
         
        #endregion//UI Controls
    }
}
