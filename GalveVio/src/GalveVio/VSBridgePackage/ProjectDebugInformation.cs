namespace GalveVio.VSBridgePackage
{
    /// <summary>
    /// A project's drive mapping: its Windows source folder and the Unix folder it stands for.
    /// </summary>
    public class ProjectDebugInformation
    {
        public string WindowsNetworkDrive { get; set; }
        public string UnixNetworkDrive { get; set; }
    }
}
