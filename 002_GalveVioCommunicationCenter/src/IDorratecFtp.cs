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
    }
}
