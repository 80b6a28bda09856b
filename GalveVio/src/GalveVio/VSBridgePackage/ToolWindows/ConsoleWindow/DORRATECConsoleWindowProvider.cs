/*
 * Keeps one console window per id for the process through the static Instance. A window is created
 * the first time its id is asked for, and the same one is returned afterwards.
 */
using System.Collections.Generic;

namespace GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow
{
    /// <summary>
    /// Hands out the console tool windows by id, creating each on first use.
    /// </summary>
    public class DORRATECConsoleWindowProvider
    {
        private readonly Dictionary<int, ConsoleWindowControl> _windows = new Dictionary<int, ConsoleWindowControl>();

        public static DORRATECConsoleWindowProvider Instance { get; } = new DORRATECConsoleWindowProvider();

        public IVSBConsole getConsoleWindow(int id)
        {
            // The lock stops two callers with a new id from creating two windows. Create blocks
            // until the window's thread is ready, and that wait happens while holding the lock.
            lock (_windows)
            {
                ConsoleWindowControl window;
                if (!_windows.TryGetValue(id, out window))
                {
                    window = ConsoleWindowControl.Create(id);
                    _windows[id] = window;
                }
                return window;
            }
        }
    }
}
