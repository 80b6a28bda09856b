using System;
using System.Collections.Generic;

using Tamir.SharpSsh.jsch;

namespace GalveVio.CommunicationCenter
{
    /// <summary>
    /// SFTP operations on a remote target; most return true on success.
    /// </summary>
    public interface IDorratecFtp
    {
        bool Connect();
        void Close();
        bool GetFileList(string path, out List<ChannelSftp.LsEntry> fileList);
        bool Get(String fromFilePath, String toFilePath);
        bool Put(String fromFilePath, String toFilePath);
        bool Mkdir(string directory);
        bool Rmdir(string directory);
        bool Rm(string file);
        bool IsConnected();
        bool Pwd(out string currentDir);
        /// <summary>
        /// Copies a remote file, or a folder with all its contents, into a local folder.
        /// </summary>
        bool TransferToHost(string remoteFullPath, FileSystemNodeType nodeType, string localFolder);
        /// <summary>
        /// Copies a local folder with all its contents into a remote folder.
        /// </summary>
        bool TransferFromHost(string localFolder, string remoteFullPath);
    }
}
