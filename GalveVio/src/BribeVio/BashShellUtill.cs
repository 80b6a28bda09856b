/*
 * Runs commands on a remote bash shell reached through IDorratecShell, reads back their output,
 * and converts paths between a Windows network drive and its Unix mount. SendCommand is the core.
 * It appends two marker echoes to each command, then reads prompt-terminated chunks until the end
 * marker has arrived and the text ends with the magic prompt. From that text it takes the
 * command's output and whether the command exited with status zero. GetTTY, CreateDir and
 * ChangeDir are built on SendCommand, and Quote makes their arguments single bash words.
 */
using System;
using GalveVio.CommunicationCenter;
using GalveVio.VSBridgePackage;
using System.Text.RegularExpressions;
using GalveVio.VSBridgePackage.NlogUtils;

namespace BribeVio
{
    /// <summary>
    /// Helpers that run bash commands over an IDorratecShell and map paths between a Windows mapped
    /// drive and its Unix location.
    /// </summary>
    public class BashShellUtill
    {
        /// <summary>
        /// Echoed only when the command exits with status zero, because SendCommand joins it with
        /// "&amp;&amp;"; if it is present at the end of the output, the command succeeded.
        /// </summary>
        private static readonly string SUCCESS_ECHO = "1E01CCDC-8531-11DE-A31E-28CE56D89593";
        /// <summary>
        /// Echoed after the command whatever its status, because it follows ";"; everything before
        /// it is the command's output.
        /// </summary>
        private static readonly string COMMAND_END_ECHO = "505A5974-8531-11DE-8907-35CF56D89593";
        /// <summary>
        /// SendCommand stops reading only once the collected text ends with this string, so the
        /// remote shell's prompt has to end with it; GetPrompt and IsEndWithPrompt expose it to
        /// other code.
        /// </summary>
        const string _MagicPrompt = "M1A2G3I4C";
        private const int _StringBuilderSize = 2048;



        /// <summary>
        /// Unix separator that Combine places between its two parts.
        /// </summary>
        public const char DirectorySeperatorChar = '/';

        /// <summary>
        /// Replaces the Unix drive prefix with the Windows drive, then turns every '/' into '\'.
        /// Example: drives "Z:" and "/home/u" with "/home/u/src" give "Z:/src" and then "Z:\src".
        /// Every match is replaced, not only a leading one.
        /// </summary>
        public static string ConvertToWindowsDir(string windowsNetworkDrive, string unixNetworkDrive, string unixDir)
        {
            string WinDir = string.Empty;
            try
            {
                string windowsDrive = windowsNetworkDrive.Replace(@"\", "/");

                // unixNetworkDrive is used as a case-insensitive regex pattern and windowsDrive as
                // the replacement text, so regex characters in either are interpreted.
                WinDir = Regex.Replace(unixDir, unixNetworkDrive, windowsDrive, RegexOptions.IgnoreCase);

                WinDir = WinDir.Replace('/', '\\');
            }
            catch (Exception)
            {
                throw;
            }

            return WinDir;
        }

        /// <summary>
        /// The reverse of ConvertToWindowsDir. Both the drive and the path are first given forward
        /// slashes so the drive can match. Example: "Z:" and "/home/u" with "Z:\src" give "Z:/src"
        /// and then "/home/u/src".
        /// </summary>
        public static string ConvertToUnixDir(string windowsNetworkDrive, string unixNetworkDrive, string winDir)
        {
            string windowsDrive = windowsNetworkDrive.Replace(@"\", "/");

            string tempWinDir = winDir.Replace(@"\", "/");
            return Regex.Replace(tempWinDir, windowsDrive, unixNetworkDrive, RegexOptions.IgnoreCase);
        }

        internal static bool ChangeDir(IntPtr shell, string dir)
        {
            bool res = false;

            return res;
        }

        /// <summary>
        /// Runs tty and, on success, returns its output with CR/LF trimmed as the shell's terminal
        /// device; on failure tty stays "".
        /// </summary>
        public static bool GetTTY(IDorratecShell shell, out string tty)
        {
            bool succeeded = false;
            string cmd = "tty";
            tty = "";
            string response;
            if (SendCommand(shell, cmd, out response))
            {
                tty = response.Trim(new char[]{'\r','\n'});
                succeeded = true;
            }

            return succeeded;
        }

        /// <summary>
        /// Example: for cmd "ls" it sends "ls &amp;&amp; echo &lt;success&gt;;echo &lt;end&gt;".
        /// The result is true only when the success marker ends the output, and response then holds
        /// the output alone. On a non-zero exit, response holds the output and the result is false.
        /// </summary>
        static public bool SendCommand(IDorratecShell shell, string cmd, out string response)
        {
            NLog.LogManager.GetCurrentClassLogger().Debug("SendCommand CMD:" + cmd);
            string cmdWithSuccessString = string.Format("{0} && echo {1};echo {2}", cmd, SUCCESS_ECHO, COMMAND_END_ECHO);
            shell.Send(cmdWithSuccessString);
            bool succeeded = false;
            response = string.Empty;

            // Both conditions are needed: the end marker alone may arrive in a chunk before the
            // prompt that follows it.
            while (!(response.Contains(COMMAND_END_ECHO) && response.EndsWith(_MagicPrompt)))
            {
                string responseStr;

                // A failed receive returns false at once, and response keeps whatever partial text
                // was collected.
                if (!shell.PromptReceive(out responseStr))
                {
                    return false;
                }

                // A null chunk stops reading early; if the end marker never came, IndexOf gives -1
                // and Substring throws, which is logged and rethrown below.
                if (responseStr == null)
                {
                    break;
                }

                response += responseStr;
            }

            try
            {
                response = response.Substring(0, response.IndexOf(COMMAND_END_ECHO));
                response = response.Trim(new char[] { '\r', '\n' });
                // Trimming first lets the check work when a newline follows the success marker.
                if (response.EndsWith(SUCCESS_ECHO))
                {
                    response = response.Substring(0, response.IndexOf(SUCCESS_ECHO));
                    succeeded = true;
                }
            }
            catch (Exception e)
            {
                NLog.LogManager.GetCurrentClassLogger().ErrorException("SendCommand exception:", e);
                throw e;
            }


            NLog.LogManager.GetCurrentClassLogger().Debug("SendCommand RESPONSE:" + response);
            return succeeded;
        }

        public static bool CreateDir(IDorratecShell shell, string path)
        {
            bool ret = false;
            // "-p" creates missing parents and succeeds if the directory already exists. The path
            // goes as one quoted word, spaces and all.
            string cmd = string.Format("mkdir -p {0}", Quote(path));
            string response;
            // On failure response holds the command's own output, such as mkdir's error text,
            // which is logged at debug level.
            ret = SendCommand(shell, cmd, out response);
            if (!ret)
            {
                if (response != null)
                {
                    NLog.LogManager.GetCurrentClassLogger().Debug(String.Format("mkdir failed: {0}", response));
                }
            }

            return ret;
        }

        /// <summary>
        /// A cd stays in effect in that shell session, so later commands sent to the same shell run
        /// in dir.
        /// </summary>
        public static bool ChangeDir(IDorratecShell shell, string dir)
        {
            bool ret = false;
            string cmd = string.Format("cd {0}", Quote(dir));
            string response;
            ret = SendCommand(shell, cmd, out response);
            if (!ret)
            {
                if (response != null)
                {
                    NLog.LogManager.GetCurrentClassLogger().Debug(String.Format("cd failed: {0}", response));
                }
            }

            return ret;
        }

        /// <summary>
        /// The text as one bash word in single quotes: "a b" gives 'a b', and a quote inside it
        /// becomes '\''.
        /// </summary>
        public static string Quote(string text)
        {
            // Example: it's becomes 'it'\''s', which bash reads back as the original text.
            return "'" + text.Replace("'", @"'\''") + "'";
        }

        /// <summary>
        /// Joins with '/', then collapses runs of slashes anywhere in the result. Example: "/a/"
        /// and "b" give "/a//b" and then "/a/b".
        /// </summary>
        public static string Combine(string path1, string path2)
        {
            string combined = string.Format("{0}{1}{2}", path1, BashShellUtill.DirectorySeperatorChar, path2);
            combined = combined.Replace("///", "/");
            combined = combined.Replace("//", "/");
            return combined;
        }

        public static bool IsEndWithPrompt(string responseStr)
        {
            return responseStr.EndsWith(BashShellUtill._MagicPrompt);
        }

        public static string GetPrompt()
        {
            return BashShellUtill._MagicPrompt;
        }
    }
}
