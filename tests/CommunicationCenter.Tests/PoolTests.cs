/*
 * Exercises the shared shell pool against a live SSH account and a local Cygwin target. Each test
 * adds a target, waits for its background connections to reach the requested count, takes shells
 * out and watches the pool refill. It then removes the target so later tests start with an empty
 * pool for that key.
 */
using System.Collections.Generic;
using GalveVio.CommunicationCenter;
using Xunit;

namespace GalveVio.Tests
{
    public class PoolTests
    {
        private readonly TargetsPool _Pool = TargetsPool.GetInstance();

        [Fact]
        public void PoolFillsObtainsRefillsAndRemoves()
        {
            // Asks for two shells. They connect in the background, so the next check accepts
            // either pending or available ones.
            _Pool.AddTarget(Target.Host, Target.User, Target.Password, 2);
            Assert.True(_Pool.GetPendingShells(Target.Host, Target.User) + _Pool.GetAvalability(Target.Host, Target.User) > 0);
            Wait.Until(() => _Pool.GetAvalability(Target.Host, Target.User) == 2);
            List<string> targets;
            Assert.True(_Pool.GetActiveTargets(out targets));
            Assert.Contains(Target.User + "@" + Target.Host, targets);

            IDorratecShell shell = _Pool.ObtainTarget(Target.Host, Target.User);
            Assert.NotNull(shell);
            // Taking a shell drops availability from 2 to 1. The pool then opens a replacement,
            // which the following wait sees as 2 again.
            Assert.Equal(1, _Pool.GetAvalability(Target.Host, Target.User));
            Wait.Until(() => _Pool.GetAvalability(Target.Host, Target.User) == 2);
            string response;
            Assert.True(shell.Send("echo used"));
            Assert.True(shell.PromptReceive(out response));
            Assert.StartsWith("used", response);

            // Closes the shell handed out above, so it can no longer read a prompt.
            _Pool.RemoveUsedTarget();
            Assert.False(shell.PromptReceive(out response));
            IDorratecShell other = _Pool.ObtainTarget(Target.Host, Target.User);
            Wait.Until(() => _Pool.GetAvalability(Target.Host, Target.User) == 2);
            // Copies the private per-key list of pooled shells before removal, so they can still
            // be checked after the pool drops them.
            var pooled = ((Dictionary<string, List<IDorratecShell>>)typeof(TargetsPool).GetField("_ActiveShellPool", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(_Pool))[other.GetGroupKey()].ToArray();
            _Pool.RemoveTarget(other);
            // Every copied shell must fail either to send or to read a reply once its target is
            // removed.
            Assert.All(pooled, s => Assert.False(s.Send("echo still") && s.PromptReceive(out response)));
            _Pool.AddTarget(Target.Host, Target.User, Target.Password, 1);
            Wait.Until(() => _Pool.GetAvalability(Target.Host, Target.User) == 1);
            // Removing by host and user clears the key, so availability is 0 and obtaining returns
            // null.
            _Pool.RemoveTarget(Target.Host, Target.User);
            Assert.Equal(0, _Pool.GetAvalability(Target.Host, Target.User));
            Assert.Null(_Pool.ObtainTarget(Target.Host, Target.User));
        }

        [Fact]
        public void CygwinTargetRefillsWithCygwinShells()
        {
            // The password is empty here, and the refill check shows that replacements for this
            // key are also Cygwin shells.
            _Pool.AddTarget("LOCALHOST", "CYGWIN", "", 1);
            Wait.Until(() => _Pool.GetAvalability("LOCALHOST", "CYGWIN") == 1);
            IDorratecShell shell = _Pool.ObtainTarget("LOCALHOST", "CYGWIN");
            Assert.IsType<DORRATECCygwinShell>(shell);
            Wait.Until(() => _Pool.GetAvalability("LOCALHOST", "CYGWIN") == 1);
            IDorratecShell refill = _Pool.ObtainTarget("LOCALHOST", "CYGWIN");
            Assert.IsType<DORRATECCygwinShell>(refill);
            _Pool.RemoveUsedTarget();
            _Pool.RemoveTarget("LOCALHOST", "CYGWIN");
        }

        [Fact]
        public void TestSshTargetTellsGoodFromBadPassword()
        {
            Assert.True(_Pool.TestSshTarget(Target.Host, Target.User, Target.Password, 0));
            Assert.False(_Pool.TestSshTarget(Target.Host, Target.User, "wrong-password", 0));
        }
    }
}
