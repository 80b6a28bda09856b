using System;

namespace CMD
{
    /// <summary>
    /// The answer of an update check: whether a newer release exists, and which.
    /// </summary>
    public class AutoUpdateResult
    {
        public bool IsNewVersionAvailable { get; set; }
        public Release AvailableRelease { get; set; }
    }

    public class Release
    {
        public string Path { get; set; }
        public Version Version { get; set; }
        public string NavigateUrl { get; set; }
    }
}
