namespace GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow
{
    /// <summary>
    /// The console tool window as the run and the debugger use it.
    /// </summary>
    public interface IVSBConsole
    {
        void Show();
        /// <summary>Empties the window and the typed input not read yet.</summary>
        void Clean();
        /// <summary>Releases a waiting Read, which then returns no bytes.</summary>
        void Free();
        /// <summary>Blocks until the user typed a line and returns its bytes, line end included.</summary>
        byte[] Read();
        void Write(byte[] data);
    }
}
