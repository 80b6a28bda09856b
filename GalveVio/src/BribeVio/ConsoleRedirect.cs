/*
 * Connects a console window to a remote shell using two threads started by the constructor. One
 * thread reads typed bytes from the console, echoes them back to it and forwards them to the
 * shell. The other reads shell output without waiting for a prompt, replaces prompt text with
 * "\r\n>", and writes the result to the console. Both loop while _Run is set. A failed send or
 * receive, or any exception, calls Stop, which clears _Run and frees the console.
 */
using System;
using System.Text;
using GalveVio.CommunicationCenter;
using System.Threading;
using Microsoft.VisualStudio.Shell.Interop;
using System.Text.RegularExpressions;
using NLog;
using GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow;

namespace BribeVio
{
    class ConsoleRedirect
    {
        private const int _StringBuilderSize = 2048;

        private IDorratecShell       _ConsoleShell = null;
        private Thread          _StdInThread  = null;
        private Thread          _StdOutThread = null;
        private IVSBConsole    _Console = null;

        /// <summary>
        /// Checked only at the top of each loop, so a thread blocked in Read or NonPromptReceive
        /// finishes that call before it notices Stop.
        /// </summary>
        private bool            _Run = true;

        internal ConsoleRedirect(IDorratecShell consoleShell, IVSBConsole iConsole)
        {
            _ConsoleShell = consoleShell;
            _Console = iConsole;
            // Cleared before the threads start, so the window shows only output from this session.
            _Console.Clean();


            // Both threads start at once and are never joined; they end only through Stop.
            _StdInThread = new Thread(new ThreadStart(StdInRedirect ));
            _StdOutThread = new Thread(new ThreadStart(StdOutRedirect));

            _StdInThread.Start();
            _StdOutThread.Start();
        }

        internal void Stop()
        {
            _Run = false;

            // Either thread can reach Stop, often twice through its catch block, and both at
            // once. The null check under the lock lets only the first call free the console.
            lock (this)
            {
                if (_Console != null)
                {
                    _Console.Free();
                    _Console = null;
                }
            }
        }

        internal void StdInRedirect()
        {
            while (_Run)
            {
                try
                {
                	byte[] bufIn = _Console.Read();

                    // Input is decoded with the system default code page, and output is encoded
                    // with it below, as the console decodes it.
                    string bufStr = System.Text.Encoding.Default.GetString(bufIn);

                    
                    // Typed bytes are echoed to the console here before they are sent to the
                    // shell.
                    _Console.Write(bufIn);
                    // A false result from Write ends both loops through Stop.
                    if (!_ConsoleShell.Write(bufStr))
                    {
                        Stop();
                    }
                }
                catch (Exception e)
                {
                    LogManager.GetCurrentClassLogger().ErrorException("StdInRedirect: ", e);
                    Stop();
                }
            }
        }

        internal void StdOutRedirect()
        {
            string responseStr;
            string prompt = _ConsoleShell.GetPrompt();
            // A trailing '$' is removed before the prompt becomes a pattern, where it would act as
            // an end anchor. Example: "abc$" gives "(?:abc)". The prompt is not escaped, so any
            // other regex characters in it still act as pattern.
            prompt = prompt.TrimEnd(new char[] { '$' });
            string regex = String.Format(@"(?:{0})", prompt);

            while (_Run)
            {
                try
                {
                    // -1 marks a failed receive and stops the redirect; other results with null or
                    // empty text are skipped.
                    if (-1 != _ConsoleShell.NonPromptReceive(out responseStr))
                    {
                        if (responseStr != null && responseStr != string.Empty)
                        {
                            // Each occurrence of the prompt is shown as a short ">" on a new line.
                            responseStr = Regex.Replace(responseStr, regex, "\r\n>");

                            _Console.Write(Encoding.Default.GetBytes(responseStr));
                        }
                    }
                    else
                    {
                        Stop();
                    }
                }

                catch (Exception e)
                {
                    LogManager.GetCurrentClassLogger().ErrorException("StdOutRedirect: ", e);
                    Stop();
                }
            }
        }
    }
}
