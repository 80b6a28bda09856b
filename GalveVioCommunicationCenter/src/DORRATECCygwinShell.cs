using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Win32;

namespace GalveVio.CommunicationCenter
{
    /// <summary>
    /// DORRATEC compliant local shell: the bash of the Cygwin installation that the registry
    /// names, answering the same prompt protocol as DORRATECSshShell. Like a remote shell it runs
    /// on a terminal of its own (through that installation's script), in a session of its own, so
    /// that tty names it and the caller's terminal is left alone.
    /// </summary>
    public class DORRATECCygwinShell : IDorratecShell
    {
        private const string _MagicPrompt = "M1A2G3I4C";
        private const string _CygwinSetupKey = @"SOFTWARE\Cygwin\setup";

        private Process _Bash;
        private Stream _Output;
        private readonly StringBuilder _Pending = new StringBuilder();
        private string _Prompt = _MagicPrompt + "$";

        #region Communication Shell Members

        public bool Connect()
        {
            try
            {
                string rootDir = (string)Registry.LocalMachine.OpenSubKey(_CygwinSetupKey).GetValue("rootdir");
                string bash = Path.Combine(rootDir, "bin", "bash");
                // As DORRATECSshShell's remote bash: a dumb terminal that does not echo what is
                // sent, and line editing on, so that a program reading this terminal, not the
                // waiting bash, gets the lines typed in the console window.
                var info = new ProcessStartInfo(Path.Combine(rootDir, "bin", "script"),
                    "-qfc \"stty -echo; exec " + bash + " -i\" /dev/null")
                {
                    UseShellExecute = false,
                    RedirectStandardInput = true,
                    RedirectStandardOutput = true,
                };
                info.EnvironmentVariables["TERM"] = "dumb";
                _Bash = Process.Start(info);
                _Output = _Bash.StandardOutput.BaseStream;
                Send("PS1=" + _MagicPrompt + ";PROMPT_COMMAND=\"\";PS2=\">\";echo clear");
                string resp;
                while (PromptReceive(out resp) && !resp.EndsWith("clear\r\n" + _MagicPrompt))
                {
                }
                return resp != null;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return false;
            }
        }

        public bool Send(string command)
        {
            return Write(command + "\n");
        }

        public bool Write(string data)
        {
            try
            {
                byte[] bytes = Encoding.Default.GetBytes(data);
                _Bash.StandardInput.BaseStream.Write(bytes, 0, bytes.Length);
                _Bash.StandardInput.BaseStream.Flush();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public bool PromptReceive(out string response)
        {
            response = null;
            try
            {
                var prompt = new Regex(_Prompt);
                Match match;
                while (!(match = prompt.Match(_Pending.ToString())).Success)
                {
                    string chunk;
                    if (ReadOutput(out chunk) <= 0)
                    {
                        return false;
                    }
                    _Pending.Append(chunk);
                }
                response = _Pending.ToString(0, match.Index + match.Length);
                _Pending.Remove(0, match.Index + match.Length);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Line ends come as a terminal gives them ("\r\n"), as on a remote shell.
        /// </summary>
        public int NonPromptReceive(out string response)
        {
            response = null;
            try
            {
                if (_Pending.Length > 0)
                {
                    response = _Pending.ToString();
                    _Pending.Clear();
                    return response.Length;
                }
                return ReadOutput(out response);
            }
            catch (Exception)
            {
                return -1;
            }
        }

        private int ReadOutput(out string response)
        {
            response = null;
            try
            {
                byte[] buffer = new byte[1024];
                int numBytes = _Output.Read(buffer, 0, buffer.Length);
                if (numBytes > 0)
                {
                    response = Encoding.Default.GetString(buffer, 0, numBytes);
                }
                return numBytes;
            }
            catch (Exception)
            {
                return -1;
            }
        }

        public void Clear()
        {
        }

        public string GetGroupKey()
        {
            return GetUser() + "@" + GetHost();
        }

        public void Discard()
        {
            Close();
        }

        public void SetPrompt(string prompt)
        {
            _Prompt = prompt;
        }

        public string GetPrompt()
        {
            return _Prompt;
        }

        public void Close()
        {
            try
            {
                if (_Bash != null && !_Bash.HasExited)
                {
                    _Bash.Kill();
                }
            }
            catch (Exception)
            {
            }
        }

        public string GetPassword()
        {
            return string.Empty;
        }

        public string GetHost()
        {
            return "LOCALHOST";
        }

        public string GetUser()
        {
            return "CYGWIN";
        }

        #endregion
    }
}
