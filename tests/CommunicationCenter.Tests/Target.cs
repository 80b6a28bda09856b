using System;

namespace GalveVio.Tests
{
    /// <summary>The test account on the local sshd, as the setup command prints it.</summary>
    public static class Target
    {
        public static readonly string Host = Environment.GetEnvironmentVariable("VSB_HOST") ?? "127.0.0.1";
        public static readonly string User = Environment.GetEnvironmentVariable("VSB_USER") ?? "vsbtest";
        public static readonly string Password = Environment.GetEnvironmentVariable("VSB_PASSWORD") ?? "vsbtest-Pass1";
    }
}
