namespace GalveVio.VSBridgePackage.CommunicationCenter
{
    public static class CommunicationSettings
    {
        /// <summary>
        /// Shells pre-opened for each target: the debugger takes three at once, a run takes two.
        /// </summary>
        public const int NumberOfConnectionsPerTarget = 3;
    }
}
