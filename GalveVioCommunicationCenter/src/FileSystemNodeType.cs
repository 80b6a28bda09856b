/*
 * Classifies a remote directory entry as Dir, File or Link from its SharpSsh attributes.
 */
namespace GalveVio.CommunicationCenter
{
    /// <summary>
    /// Kind of a remote file system entry.
    /// </summary>
    public enum FileSystemNodeType
    {
        Dir,
        File,
        Link
    }

    public static class LsEntryExtensions
    {
        public static FileSystemNodeType GetNodeType(this Tamir.SharpSsh.jsch.ChannelSftp.LsEntry entry)
        {
            // Links are checked first, so a link to a directory counts as Link rather than Dir,
            // and TransferToHost does not recurse into it.
            if (entry.getAttrs().isLink())
            {
                return FileSystemNodeType.Link;
            }
            return entry.getAttrs().isDir() ? FileSystemNodeType.Dir : FileSystemNodeType.File;
        }
    }
}
