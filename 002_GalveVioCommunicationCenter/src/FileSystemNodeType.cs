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
}
