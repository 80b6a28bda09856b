/*
 * Wraps an SSH.NET SftpClient behind IDorratecFtp. Run turns each exception into a false result
 * and prints the exception's message to the console. Directory listings are converted to SharpSsh
 * LsEntry objects, so callers work with that type. TransferToHost and TransferFromHost copy whole
 * trees recursively, one in each direction; they carry on after a failed item and return false if
 * any item failed. Connect has to succeed before the other operations can.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Renci.SshNet;
using Tamir.SharpSsh.jsch;

namespace GalveVio.CommunicationCenter
{
    /// <summary>
    /// DORRATEC compliant sftp session; every operation returns true on success and false on
    /// failure.
    /// </summary>
    public class DORRATECSshFtp : IDorratecFtp
    {
        private SftpClient _Sftp;

        public DORRATECSshFtp(string host, string user, string password)
        {
            Host = host;
            User = user;
            // The client is only created here; Connect opens the connection.
            _Sftp = new SftpClient(host, user, password);
        }

        public string Host { get; private set; }
        public string User { get; private set; }

        public bool Connect()
        {
            return Run(() => _Sftp.Connect());
        }

        public void Close()
        {
            Run(() => _Sftp.Disconnect());
        }

        public bool IsConnected()
        {
            return _Sftp.IsConnected;
        }

        public bool GetFileList(string path, out List<ChannelSftp.LsEntry> fileList)
        {
            List<ChannelSftp.LsEntry> list = null;
            // Each SSH.NET entry is wrapped in a SharpSsh LsEntry. Entries named "." and ".." are
            // not filtered here.
            bool res = Run(() => list = _Sftp.ListDirectory(path).Select(f => new ChannelSftp.LsEntry(f)).ToList());
            // On failure, fileList is an empty list rather than null, and the result is false.
            fileList = list ?? new List<ChannelSftp.LsEntry>();
            return res;
        }

        public bool Get(string fromFilePath, string toFilePath)
        {
            return Run(() =>
            {
                using (var file = File.Create(toFilePath))
                {
                    _Sftp.DownloadFile(fromFilePath, file);
                }
            });
        }

        public bool Put(string fromFilePath, string toFilePath)
        {
            return Run(() =>
            {
                using (var file = File.OpenRead(fromFilePath))
                {
                    // The true argument lets UploadFile overwrite an existing remote file.
                    _Sftp.UploadFile(file, toFilePath, true);
                }
            });
        }

        public bool Mkdir(string directory)
        {
            return Run(() => _Sftp.CreateDirectory(directory));
        }

        public bool Rmdir(string directory)
        {
            return Run(() => _Sftp.DeleteDirectory(directory));
        }

        public bool Rm(string file)
        {
            return Run(() => _Sftp.DeleteFile(file));
        }

        public bool Pwd(out string currentDir)
        {
            string dir = null;
            bool res = Run(() => dir = _Sftp.WorkingDirectory);
            // currentDir stays null when reading the working directory fails.
            currentDir = dir;
            return res;
        }

        public bool TransferToHost(string remoteFullPath, FileSystemNodeType nodeType, string localFolder)
        {
            // The local name is the last segment of the remote path, ignoring trailing slashes.
            // For example, "/home/u/src/" copied into "C:\out" gives "C:\out\src".
            string localPath = Path.Combine(localFolder, remoteFullPath.TrimEnd('/').Split('/').Last());
            // Files and links are both downloaded through Get; only Dir entries recurse.
            if (nodeType != FileSystemNodeType.Dir)
            {
                return Get(remoteFullPath, localPath);
            }
            List<ChannelSftp.LsEntry> entries;
            // Directory.CreateDirectory succeeds when the folder already exists, so a repeated
            // transfer merges into it.
            if (!Run(() => Directory.CreateDirectory(localPath)) || !GetFileList(remoteFullPath, out entries))
            {
                return false;
            }
            bool res = true;
            // Following "." and ".." would recurse into the same directory and its parent without
            // end.
            foreach (var entry in entries.Where(e => e.getFilename() != "." && e.getFilename() != ".."))
            {
                // &= keeps the loop going after a failure, so the remaining entries are still
                // copied and the result still ends up false.
                res &= TransferToHost(remoteFullPath.TrimEnd('/') + "/" + entry.getFilename(), entry.GetNodeType(), localPath);
            }
            return res;
        }

        public bool TransferFromHost(string localFolder, string remoteFullPath)
        {
            string remoteDir = remoteFullPath;
            // When the target is a file, its parent folder is used instead: "/a/b.txt" gives
            // "/a/". If reading the attributes throws, for example on a missing path, the method
            // returns false.
            if (!Run(() => { if (!_Sftp.GetAttributes(remoteFullPath).IsDirectory) remoteDir = remoteFullPath.Substring(0, remoteFullPath.LastIndexOf('/') + 1); }))
            {
                return false;
            }
            // The local folder's own name is created under remoteDir: "C:\src\" copied into "/a"
            // gives "/a/src".
            string remotePath = remoteDir.TrimEnd('/') + "/" + Path.GetFileName(localFolder.TrimEnd('/', '\\'));
            // An existing remote folder is reused rather than created again.
            if (!_Sftp.Exists(remotePath) && !Mkdir(remotePath))
            {
                return false;
            }
            bool res = true;
            foreach (string file in Directory.GetFiles(localFolder))
            {
                res &= Put(file, remotePath + "/" + Path.GetFileName(file));
            }
            foreach (string dir in Directory.GetDirectories(localFolder))
            {
                // Subfolders recurse with remotePath as their new parent, which keeps the shape of
                // the tree.
                res &= TransferFromHost(dir, remotePath);
            }
            return res;
        }

        /// <summary>
        /// Runs action and returns true. On any exception it prints the message and returns false.
        /// </summary>
        private static bool Run(Action action)
        {
            try
            {
                action();
                return true;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return false;
            }
        }
    }
}
