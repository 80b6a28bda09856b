/*
 * Drives the SFTP file and folder browser dialogs against a live target host with xUnit. Each test
 * first calls MakeRemoteFolder, which creates a uniquely named folder holding afile.txt and the
 * subfolders zdir and ydir over an SSH shell, then writes that path to the BrowserLastPath
 * registry value so the dialog opens there. The nested dialog subclasses expose the protected
 * list, tree, text box and action button. Call and GetField reach private members of
 * UnixBrowserDialog by reflection. Wait.Until polls until a listing has arrived before anything
 * about it is asserted.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using GalveVio.CommunicationCenter;
using GalveVio.CommunicationCenter.UI;
using Microsoft.Win32;
using Xunit;

namespace GalveVio.Tests
{
    public class DialogTests
    {
        /// <summary>The file dialog with its list, tree and buttons reachable from the test.</summary>
        private class FileDialog : SftpFileBrowserDialog
        {
            public FileDialog() : base(Target.Host, Target.User, Target.Password) { }
            public ListView List { get { return _lstFileSystemNodes; } }
            public TreeView Tree { get { return _treeView; } }
            /// <summary>
            /// Controls.Find searches all nested children here; if no control has that name,
            /// indexing [0] throws IndexOutOfRangeException.
            /// </summary>
            public Button NewFolder { get { return (Button)Controls.Find("_btnNewFolder", true)[0]; } }
            /// <summary>
            /// Clicks the action button; the file test expects this to set DialogResult to OK and
            /// FullPath to the selected entry.
            /// </summary>
            public void Select() { _btnAction.PerformClick(); }
            public string[] Names { get { return List.Items.Cast<ListViewItem>().Select(i => i.Text).ToArray(); } }
        }

        private class FolderDialog : SFtpFolderBrowserDialog
        {
            public FolderDialog() : base(Target.Host, Target.User, Target.Password) { }
            public TextBox Folder { get { return _txtFolder; } }
            public ListView List { get { return _lstFileSystemNodes; } }
            public void Select() { _btnAction.PerformClick(); }
        }

        /// <summary>
        /// Parent of every test folder; the history test expects the tree node above the test
        /// folder to resolve to this path.
        /// </summary>
        private static readonly string Home = "/home/" + Target.User;

        /// <summary>Makes a folder with a file and two subfolders on the target and opens the dialogs there.</summary>
        private static string MakeRemoteFolder()
        {
            // The first eight hex digits of a new GUID make the name unique per run, so runs never
            // see each other's folders.
            string folder = Home + "/dlg-" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var shell = new DORRATECSshShell(Target.Host, Target.User, Target.Password);
            Assert.True(shell.Connect());
            string response;
            // A single command line means one prompt wait covers all of it; the && skips writing
            // the file if mkdir fails, and -p creates any missing parents.
            shell.Send("mkdir -p " + folder + "/zdir " + folder + "/ydir && echo x > " + folder + "/afile.txt");
            // Waiting for the prompt ensures the folders and file exist before a dialog lists
            // them.
            Assert.True(shell.PromptReceive(out response));
            shell.Close();
            // The dialogs start browsing from this value; writing under LocalMachine needs a
            // process with administrator rights.
            Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Renlatix").SetValue("BrowserLastPath", folder);
            return folder;
        }

        private static object Call(object dialog, string method, params object[] arguments)
        {
            // GetMethod with NonPublic | Instance finds only methods declared on UnixBrowserDialog
            // itself, and Invoke wraps anything the method throws in a TargetInvocationException.
            return typeof(UnixBrowserDialog).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(dialog, arguments);
        }

        [Fact]
        public void FileDialogListsTheLastFolderFoldersFirstAndReturnsTheSelectedFile()
        {
            string folder = MakeRemoteFolder();
            using (var dialog = new FileDialog())
            {
                dialog.Show();
                Wait.Until(() => dialog.List.Items.Count == 3);
                // Folders come first in name order, so ydir precedes zdir even though zdir was
                // created first, and the file comes last.
                Assert.Equal(new[] { "ydir", "zdir", "afile.txt" }, dialog.Names);
                // echo x writes "x" plus a newline, so the size column of afile.txt reads 2.
                Assert.Equal("2", dialog.List.Items[2].SubItems[1].Text);
                dialog.Tree.Focus();
                dialog.List.Focus();
                // Focus has passed from the tree to the list, and the test expects the New Folder
                // button to be disabled in that state.
                Assert.False(dialog.NewFolder.Enabled);
                dialog.List.Items[2].Selected = true;
                dialog.Select();
                Assert.Equal(DialogResult.OK, dialog.DialogResult);
                Assert.Equal(folder + "/afile.txt", dialog.FullPath);
            }
            // After the dialog is disposed, the stored path is the folder of the chosen file, not
            // the file itself.
            Assert.Equal(folder, Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Renlatix").GetValue("BrowserLastPath"));
        }

        [Fact]
        public void FolderDialogShowsFoldersOnlyAndChecksATypedFolder()
        {
            string folder = MakeRemoteFolder();
            using (var dialog = new FolderDialog())
            {
                dialog.Show();
                // The folder dialog omits afile.txt, so two entries remain, and name order puts
                // zdir at index 1.
                Wait.Until(() => dialog.List.Items.Count == 2);
                Assert.Equal("zdir", dialog.List.Items[1].Text);
                // A typed name is taken relative to the current folder, so "zdir" resolves to
                // folder + "/zdir".
                dialog.Folder.Text = "zdir";
                dialog.Select();
                Assert.Equal(folder + "/zdir", dialog.FullPath);
            }
        }

        [Fact]
        public void HistoryGoesBackAndForwardAndDropsForwardOnANewPath()
        {
            MakeRemoteFolder();
            using (var dialog = new FileDialog())
            {
                dialog.Show();
                Wait.Until(() => dialog.List.Items.Count == 3);
                // The dialog opened at BrowserLastPath, so the selected tree node is the test
                // folder.
                TreeNode folderNode = dialog.Tree.SelectedNode;
                dialog.Tree.SelectedNode = folderNode.Nodes.Cast<TreeNode>().Single(n => n.Text == "zdir");
                // zdir is empty, so an empty list shows that its listing has arrived.
                Wait.Until(() => dialog.List.Items.Count == 0);
                var history = (System.Collections.Generic.List<string>)typeof(UnixBrowserDialog)
                    .GetField("_selectionHistory", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(dialog);
                // The history holds the starting folder and zdir.
                Assert.Equal(2, history.Count);

                Call(dialog, "GoBack");
                Wait.Until(() => dialog.List.Items.Count == 3);
                Assert.True((bool)Call(dialog, "CanGoForward"));
                Call(dialog, "GoForward");
                Wait.Until(() => dialog.List.Items.Count == 0);
                // At the newest history entry there is nothing to go forward to.
                Assert.False((bool)Call(dialog, "CanGoForward"));

                Call(dialog, "GoBack");
                Wait.Until(() => dialog.List.Items.Count == 3);
                // After GoBack the history is [folder, zdir] with the position on folder; moving
                // to a new path drops zdir and appends Home, giving [folder, Home], still two
                // entries.
                dialog.Tree.SelectedNode = folderNode.Parent;
                // Both the tree change and the dropped forward entry are awaited, since either may
                // land after the selection is set.
                Wait.Until(() => dialog.Tree.SelectedNode.Text != folderNode.Text && !(bool)Call(dialog, "CanGoForward"));
                Assert.Equal(2, history.Count);
                Assert.Equal(Home, history.Last());
            }
        }

        [Fact]
        public void ListButtonsActOnTheItemSelectedAfterAnEarlierNewFolder()
        {
            MakeRemoteFolder();
            using (var dialog = new FileDialog())
            using (var timer = new Timer { Interval = 200 })
            {
                // Shared with the timer handler, which types whatever name holds at the moment an
                // input box is visible.
                string name = null;
                timer.Tick += (s, e) =>
                {
                    // Every 200 ms the timer looks for a visible input box, fills it with name and
                    // confirms it.
                    InputBox box = Application.OpenForms.OfType<InputBox>().FirstOrDefault(f => f.Visible);
                    if (box != null)
                    {
                        box.Controls.Find("_textBox", false)[0].Text = name;
                        ((Button)box.Controls.Find("_btnAction", false)[0]).PerformClick();
                    }
                };
                timer.Start();
                dialog.Show();
                Wait.Until(() => dialog.List.Items.Count == 3);
                dialog.List.Focus();
                foreach (string folderName in new[] { "one", "two" })
                {
                    // An item is selected again before each click, so the second New Folder acts
                    // on a selection made after the first folder was added.
                    dialog.List.Items[dialog.List.Items.Count - 1].Selected = true;
                    name = folderName;
                    dialog.NewFolder.PerformClick();
                    // Waits for the new name to appear in the list before the next round changes
                    // name.
                    Wait.Until(() => dialog.Names.Contains(folderName));
                }
            }
        }

        [Fact]
        public void OneFolderIsListedAtATimeAndATypedPathMayEndWithASlash()
        {
            string folder = MakeRemoteFolder();
            using (var dialog = new FileDialog())
            {
                dialog.Show();
                Wait.Until(() => dialog.List.Items.Count == 3);
                Call(dialog, "GotoPath", folder + "/");
                // A path ending in a slash lands on the same folder, and the count is checked
                // straight away with no wait.
                Assert.Equal(3, dialog.List.Items.Count);

                TreeNode[] children = dialog.Tree.SelectedNode.Nodes.Cast<TreeNode>().ToArray();
                children[0].Expand();
                children[1].Expand();
                // The test expects the second child to still carry a placeholder node named "*"
                // after both children are expanded.
                Assert.Equal("*", children[1].Nodes[0].Text);
                Call(dialog, "GotoPath", folder + "/zdir");
                Call(dialog, "GotoPath", folder + "/ydir");
                // Two GotoPath calls follow each other; the test expects the first to win, so the
                // tree ends on zdir and the ydir request is dropped.
                Wait.Until(() => dialog.Tree.SelectedNode.Text == "zdir" && dialog.List.Items.Count == 0);
            }
        }

        [Fact]
        public void WrongPasswordLeavesTheDialogUnconnected()
        {
            using (var dialog = new SftpFileBrowserDialog(Target.Host, "root", "wrong-password"))
            {
                // The flag is read straight after construction; with a wrong password for root,
                // the test expects it to be false.
                Assert.False((bool)typeof(UnixBrowserDialog).GetField("_isConnected", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(dialog));
            }
        }

        [Theory]
        [InlineData("build-1.0_(x86)[a]@b", true)]
        [InlineData("", false)]
        [InlineData("a b", false)]
        [InlineData("a/b", false)]
        public void FolderNamesAreChecked(string name, bool valid)
        {
            // Letters, digits and the characters . - _ ( ) [ ] @ pass; an empty name, a space and
            // a slash are rejected.
            Assert.Equal(valid, InputBox.IsValidFolderName(name));
        }
    }
}
