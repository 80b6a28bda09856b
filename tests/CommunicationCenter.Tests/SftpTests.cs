/*
 * Drives one pooled SFTP connection through listing, upload, download, folder creation and
 * removal, folder transfers both ways, and the queued sync worker. Each test makes uniquely named
 * local temp folders and remote folders under the account's home. At the end it returns the
 * connection with ReleaseSftpTarget.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using GalveVio.CommunicationCenter;
using GalveVio.CommunicationCenter.SyncFs;
using Tamir.SharpSsh.jsch;
using Xunit;

namespace GalveVio.Tests
{
    public class SftpTests
    {
        /// <summary>
        /// The home path that remote paths are built under; the Pwd check compares against it.
        /// </summary>
        private static string Home { get { return "/home/" + Target.User; } }

        private static string LocalFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), "vsb-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Returns the file names of a remote listing, including the "." entry the server reports.
        /// </summary>
        private static List<string> Names(IDorratecFtp ftp, string path)
        {
            List<ChannelSftp.LsEntry> list;
            ftp.GetFileList(path, out list);
            return list.Select(e => e.getFilename()).ToList();
        }

        [Fact]
        public void SftpListsPutsGetsMakesAndRemoves()
        {
            IDorratecFtp ftp = TargetsPool.GetInstance().ObtainSftpTarget(Target.Host, Target.User, Target.Password);
            Assert.True(ftp.IsConnected());
            string pwd;
            Assert.True(ftp.Pwd(out pwd));
            Assert.Equal(Home, pwd);

            string remote = Home + "/sftp-" + Guid.NewGuid().ToString("N");
            string local = LocalFolder();
            File.WriteAllText(Path.Combine(local, "a.txt"), "alpha");
            Assert.True(ftp.Mkdir(remote));
            Assert.True(ftp.Put(Path.Combine(local, "a.txt"), remote + "/a.txt"));
            List<ChannelSftp.LsEntry> list;
            Assert.True(ftp.GetFileList(remote, out list));
            var entry = list.Single(e => e.getFilename() == "a.txt");
            Assert.Equal(FileSystemNodeType.File, entry.GetNodeType());
            // Size 5 is the byte length of the text "alpha" written above.
            Assert.Equal(5, entry.getAttrs().getSize());
            // The listing holds a "." entry for the folder itself, which reports as a directory.
            Assert.Equal(FileSystemNodeType.Dir, list.Single(e => e.getFilename() == ".").GetNodeType());

            Assert.True(ftp.Get(remote + "/a.txt", Path.Combine(local, "b.txt")));
            Assert.Equal("alpha", File.ReadAllText(Path.Combine(local, "b.txt")));
            // A missing remote file makes Get return false.
            Assert.False(ftp.Get(remote + "/missing", Path.Combine(local, "c.txt")));

            Assert.True(ftp.Rm(remote + "/a.txt"));
            // A second Rm of the same file fails because the file is already gone.
            Assert.False(ftp.Rm(remote + "/a.txt"));
            Assert.True(ftp.Rmdir(remote));
            Assert.DoesNotContain(Path.GetFileName(remote), Names(ftp, Home));
            TargetsPool.GetInstance().ReleaseSftpTarget(ftp);
        }

        [Fact]
        public void FoldersTransferBothWaysWithTheirContents()
        {
            IDorratecFtp ftp = TargetsPool.GetInstance().ObtainSftpTarget(Target.Host, Target.User, Target.Password);
            string local = LocalFolder();
            string tree = Path.Combine(local, "tree");
            Directory.CreateDirectory(Path.Combine(tree, "sub"));
            File.WriteAllText(Path.Combine(tree, "top.txt"), "top");
            File.WriteAllText(Path.Combine(tree, "sub", "deep.txt"), "deep");
            string remote = Home + "/xfer-" + Guid.NewGuid().ToString("N");
            Assert.True(ftp.Mkdir(remote));

            // The local folder lands inside the remote one under its own name, giving
            // remote/tree/sub/deep.txt. Names starting with a dot are filtered out of the listing.
            Assert.True(ftp.TransferFromHost(tree, remote));
            Assert.Equal(new[] { "deep.txt" }, Names(ftp, remote + "/tree/sub").Where(n => !n.StartsWith(".")));

            string back = LocalFolder();
            // Downloading a folder recreates it by name under the local folder, while a single
            // file lands directly in it.
            Assert.True(ftp.TransferToHost(remote + "/tree", FileSystemNodeType.Dir, back));
            Assert.Equal("deep", File.ReadAllText(Path.Combine(back, "tree", "sub", "deep.txt")));
            Assert.True(ftp.TransferToHost(remote + "/tree/top.txt", FileSystemNodeType.File, back));
            Assert.Equal("top", File.ReadAllText(Path.Combine(back, "top.txt")));
            TargetsPool.GetInstance().ReleaseSftpTarget(ftp);
        }

        [Fact]
        public void SyncAppliesPutThenRmInOrder()
        {
            IDorratecFtp ftp = TargetsPool.GetInstance().ObtainSftpTarget(Target.Host, Target.User, Target.Password);
            string local = LocalFolder();
            File.WriteAllText(Path.Combine(local, "s.txt"), "sync");
            string remote = Home + "/sync-" + Guid.NewGuid().ToString("N");
            // The sync object is built from host, user and password; the pooled connection above
            // only checks its results.
            var sync = new SshSyncFS(null, Target.Host, Target.User, Target.Password);
            // Queues put s.txt, remove s.txt, then put t.txt. Once t.txt appears, the absence of
            // s.txt shows the removal ran after its put; run first, it would have failed and left
            // s.txt behind.
            sync.Enqueue(Path.Combine(local, "s.txt"), remote + "/s.txt", SshSyncFS.OperationType.Put);
            sync.Enqueue(null, remote + "/s.txt", SshSyncFS.OperationType.Rm);
            sync.Enqueue(Path.Combine(local, "s.txt"), remote + "/t.txt", SshSyncFS.OperationType.Put);
            Wait.Until(() => Names(ftp, remote).Contains("t.txt"));
            Assert.DoesNotContain("s.txt", Names(ftp, remote));
            sync.Stop();
            // Reads the private worker thread so the test can confirm that Stop lets it end within
            // 10 seconds.
            var worker = (System.Threading.Thread)typeof(SshSyncFS).GetField("_SyncFilesThread", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(sync);
            Assert.True(worker.Join(10000));
            TargetsPool.GetInstance().ReleaseSftpTarget(ftp);
        }
    }
}
