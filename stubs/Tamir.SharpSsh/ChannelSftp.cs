// Stand-in for Tamir.SharpSsh.jsch.ChannelSftp.LsEntry (the SharpSsh library, not served by any
// registry): a directory entry as an SSH.NET SFTP listing gives it.
using System;
using Renci.SshNet.Sftp;

namespace Tamir.SharpSsh.jsch
{
    /// <summary>
    /// Each LsEntry reads one SSH.NET ISftpFile, and SftpATTRS derives the type, size, modification
    /// time and an ls-style permission string (file-type letter first) from that same file.
    /// </summary>
    public class ChannelSftp
    {
        public class LsEntry
        {
            private readonly ISftpFile _File;

            public LsEntry(ISftpFile file)
            {
                _File = file;
            }

            public string getFilename()
            {
                return _File.Name;
            }

            public SftpATTRS getAttrs()
            {
                return new SftpATTRS(_File);
            }
        }
    }

    public class SftpATTRS
    {
        private readonly ISftpFile _File;

        internal SftpATTRS(ISftpFile file)
        {
            _File = file;
        }

        public bool isDir()
        {
            return _File.IsDirectory;
        }

        public bool isLink()
        {
            return _File.IsSymbolicLink;
        }

        public long getSize()
        {
            return _File.Length;
        }

        public string getMtimeString()
        {
            return _File.LastWriteTime.ToString("ddd MMM dd HH:mm:ss yyyy");
        }

        /// <summary>The ls-style permission string, e.g. "drwxr-xr-x".</summary>
        public string getPermissionsString()
        {
            char[] chars = new char[10];
            chars[0] = _File.IsDirectory ? 'd' : _File.IsSymbolicLink ? 'l' : '-';
            bool[] bits = {
                _File.OwnerCanRead, _File.OwnerCanWrite, _File.OwnerCanExecute,
                _File.GroupCanRead, _File.GroupCanWrite, _File.GroupCanExecute,
                _File.OthersCanRead, _File.OthersCanWrite, _File.OthersCanExecute };
            for (int i = 0; i < 9; i++)
            {
                chars[i + 1] = bits[i] ? "rwx"[i % 3] : '-';
            }
            return new string(chars);
        }
    }
}
