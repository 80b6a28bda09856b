/*
 * Runs the bash helper functions over a live SSH session and checks the pure path mapping. Connect
 * opens a session with the credentials held by Target and fails the test if it cannot connect. The
 * first two tests send commands through that session and close it at the end, while the path test
 * needs no connection.
 */
using System;
using BribeVio;
using GalveVio.CommunicationCenter;
using Xunit;

namespace GalveVio.Tests
{
    public class ShellUtilTests
    {
        private static IDorratecShell Connect()
        {
            var shell = new DORRATECSshShell(Target.Host, Target.User, Target.Password);
            Assert.True(shell.Connect());
            return shell;
        }

        [Fact]
        public void SendCommandTellsSuccessFromFailureAndGetTTYNamesTheTerminal()
        {
            IDorratecShell shell = Connect();
            string response;
            Assert.True(BashShellUtill.SendCommand(shell, "echo hello", out response));
            Assert.Equal("hello\r\n", response);
            // A failing command returns false but still puts its error output in response, so the
            // message can be checked.
            Assert.False(BashShellUtill.SendCommand(shell, "ls /no-such-folder", out response));
            Assert.Contains("No such file", response);
            string tty;
            Assert.True(BashShellUtill.GetTTY(shell, out tty));
            Assert.Matches("^/dev/pts/[0-9]+$", tty);
            shell.Close();
        }

        [Fact]
        public void CreateDirAndChangeDirWorkInTheShell()
        {
            IDorratecShell shell = Connect();
            // A fresh GUID folder keeps reruns from clashing with earlier directories, and the
            // nested "a/b" means the test expects CreateDir to make the missing parents too.
            string dir = BashShellUtill.Combine("/home/" + Target.User + "/", "made-" + Guid.NewGuid().ToString("N") + "/a/b");
            Assert.True(BashShellUtill.CreateDir(shell, dir));
            Assert.True(BashShellUtill.ChangeDir(shell, dir));
            string response;
            Assert.True(BashShellUtill.SendCommand(shell, "pwd", out response));
            Assert.Equal(dir + "\r\n", response);
            Assert.False(BashShellUtill.ChangeDir(shell, dir + "/missing"));
            // The space checks that CreateDir and ChangeDir hand the whole path to the shell as
            // one argument.
            string spaced = dir + "/with space";
            Assert.True(BashShellUtill.CreateDir(shell, spaced));
            Assert.True(BashShellUtill.ChangeDir(shell, spaced));
            Assert.True(BashShellUtill.SendCommand(shell, "pwd", out response));
            Assert.Equal(spaced + "\r\n", response);
            shell.Close();
        }

        [Fact]
        public void PathsMapBetweenWindowsAndUnix()
        {
            // The root Z:\ stands for /home/dev/, so /home/dev/src/a.c maps to Z:\src\a.c. The
            // reverse call with a lowercase z: expects the drive to match regardless of case.
            Assert.Equal(@"Z:\src\a.c", BashShellUtill.ConvertToWindowsDir(@"Z:\", "/home/dev/", "/home/dev/src/a.c"));
            Assert.Equal("/home/dev/src/a.c", BashShellUtill.ConvertToUnixDir(@"Z:\", "/home/dev/", @"z:\src\a.c"));
            Assert.Equal("/a/b", BashShellUtill.Combine("/a/", "b"));
        }
    }
}
