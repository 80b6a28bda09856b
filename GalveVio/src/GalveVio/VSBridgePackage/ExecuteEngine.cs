/*
 * Runs a program on a remote target. It takes two shells for the same host and user from
 * TargetsPool, one to run the program and one for the console. After reading the console shell's
 * tty, it starts a ConsoleRedirect on that shell. It then changes to the working directory on the
 * exec shell and sends the command with stdin and stdout bound to that tty. It returns S_OK when
 * the command was sent, without waiting for the program to finish, and E_FAIL otherwise.
 */
using System;
using Microsoft.VisualStudio;
using BribeVio;

using NLog;
using GalveVio.CommunicationCenter;
using GalveVio.VSBridgePackage.CommunicationCenter;
using GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow;

namespace GalveVio.VSBridgePackage
{
    internal class ExecuteEngine
    {
        string _Command = null;
        string _Args = null;
        string _WorkingDir = null;
        IVSBConsole     _ConsoleInterface = null;
        TargetSettings   _RemoteTarget = null;

        ConsoleRedirect _Console = null;
        NLog.Logger     _Logger;

        /// <summary>
        /// C'TOR
        /// </summary>
        internal ExecuteEngine(
            string command, 
            string args, 
            string workingDir, 
            IVSBConsole consoleWindow,
            TargetSettings remoteTarget )
        {
            _Command = command;
            _Args = args;
            _WorkingDir = workingDir;
            _ConsoleInterface = consoleWindow;
            _RemoteTarget = remoteTarget;
            
            _Logger = LogManager.GetCurrentClassLogger();

        }

        internal int Execute( )
        {
            int hr = VSConstants.E_FAIL;

            TargetsPool pool = TargetsPool.GetInstance();
            // Two separate shells are needed, since the console shell is kept busy relaying
            // terminal I/O while the program runs in execShell.
            IDorratecShell execShell = pool.ObtainTarget(_RemoteTarget.HostNameOrIP, _RemoteTarget.UserName);
            IDorratecShell consoleShell = pool.ObtainTarget(_RemoteTarget.HostNameOrIP, _RemoteTarget.UserName);

            // Check
            if (execShell == null || consoleShell == null)
            {
                _Logger.Error("IVsDebuggableProjectCfg  Failed obtaining shells execShell = " + execShell);
                // Nothing has been started yet, so failing here leaves no threads or console
                // behind.
                return VSConstants.E_FAIL;
            }

            // Clean shell state
            execShell.Clear();
            consoleShell.Clear();

            // Set output link for program
            string devTTY;
            // Both redirections below point at this tty, so program output appears on consoleShell
            // rather than on execShell. It is asked before the console starts reading that shell.
            BashShellUtill.GetTTY(consoleShell, out devTTY);

            _ConsoleInterface.Show();
            _Console = new ConsoleRedirect(consoleShell, _ConsoleInterface);

            // Build Run command
            String command = "cd " + BashShellUtill.Quote(_WorkingDir);

            string response;
            // The cd persists in execShell, so the program sent next starts in _WorkingDir.
            BashShellUtill.SendCommand(execShell, command, out response);

            // Arguments are appended as typed, not quoted, so bash splits them. Example: "./app"
            // and "-v x" give "./app -v x > TTY < TTY".
            command = _Command + " ";
            if (_Args != null && _Args.Length > 0)
            {
                command = command + _Args;
            }

            command = command + " > " + devTTY;
            command = command + " < " + devTTY;
            // Send is used instead of SendCommand, so no markers are added and nothing waits for
            // the program to finish; hr reflects only whether the send succeeded.
            hr = execShell.Send(command) ? VSConstants.S_OK : VSConstants.E_FAIL;

            return hr;
        }
    }
}
