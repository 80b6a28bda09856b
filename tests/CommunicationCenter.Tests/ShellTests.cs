/*
 * Checks both shell kinds on their own, without the pool: connect, run a command, read the reply
 * up to the prompt, and close.
 */
using GalveVio.CommunicationCenter;
using Xunit;

namespace GalveVio.Tests
{
    public class ShellTests
    {
        [Fact]
        public void SshShellRunsACommandAndAnswersWithThePrompt()
        {
            var shell = new DORRATECSshShell(Target.Host, Target.User, Target.Password);
            Assert.True(shell.Connect());
            Assert.True(shell.Send("echo $((6*7))"));
            string response;
            Assert.True(shell.PromptReceive(out response));
            // The reply is the command's output, then CRLF, then the fixed text that ends every
            // reply here. The result $((6*7)) shows that bash evaluated the command.
            Assert.Equal("42\r\nM1A2G3I4C", response);
            Assert.Equal(Target.User + "@" + Target.Host, shell.GetGroupKey());
            shell.Close();
            // After Close, reading fails and leaves the response null.
            Assert.False(shell.PromptReceive(out response));
            Assert.Null(response);
        }

        [Fact]
        public void CygwinShellRunsALocalCommand()
        {
            var shell = new DORRATECCygwinShell();
            Assert.True(shell.Connect());
            Assert.True(shell.Send("echo $((6*7))"));
            string response;
            Assert.True(shell.PromptReceive(out response));
            Assert.Equal("42\r\nM1A2G3I4C", response);
            string tty;
            Assert.True(BribeVio.BashShellUtill.GetTTY(shell, out tty));
            Assert.StartsWith("/dev/pts/", tty);
            // Matches the key the pool uses for host LOCALHOST and user CYGWIN.
            Assert.Equal("CYGWIN@LOCALHOST", shell.GetGroupKey());
            shell.Close();
        }
    }
}
