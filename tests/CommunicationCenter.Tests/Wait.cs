/*
 * Polls a condition until it holds, pumping Windows Forms messages between checks so work queued
 * to this thread can run. The assembly attribute runs the tests one at a time, since they reach
 * static state such as TargetSettingsCollection.Instance.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GalveVio.Tests
{
    public static class Wait
    {
        /// <summary>Pumps window messages until the condition holds; fails after the timeout.</summary>
        public static void Until(Func<bool> condition, int seconds = 30)
        {
            var watch = Stopwatch.StartNew();
            while (!condition())
            {
                Assert.True(watch.Elapsed.TotalSeconds < seconds, "timed out");
                Application.DoEvents();
                Thread.Sleep(20);
            }
        }
    }
}
