using NLog;

namespace GalveVio.VSBridgePackage.NlogUtils
{
    /// <summary>
    /// Assertions that log a failure through NLog instead of stopping the host.
    /// </summary>
    public static class Debug
    {
        public static void Assert(bool condition)
        {
            Assert(condition, "Assertion failed");
        }

        public static void Assert(bool condition, string message)
        {
            if (!condition)
            {
                LogManager.GetCurrentClassLogger().Error("Assertion failed: " + message);
            }
        }
    }
}
