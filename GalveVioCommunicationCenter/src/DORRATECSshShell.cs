/*
 * Wraps one SharpSsh stream as a remote Unix shell with a fixed marker prompt, so each reply can
 * be cut off at the prompt. Connect opens the stream, rewrites the shell's prompt variables, then
 * sends an echo marker and reads replies until it returns, dropping the output left from setup.
 * After that, PromptReceive reads up to the prompt and NonPromptReceive reads raw bytes, while
 * Send and Write push text. The I/O methods catch exceptions and report failure through their
 * return values, and they need Connect to have created the stream.
 */
using System;
using System.Text;
using Tamir.SharpSsh;
using System.Text.RegularExpressions;

namespace GalveVio.CommunicationCenter
{
    /// <summary>
    /// DORRATEC compliant ssh shell
    /// </summary>
    public class DORRATECSshShell : IDorratecShell
    {
		private const string _MagicPrompt = "M1A2G3I4C";

        protected string m_host;
        protected string m_user;
        protected string m_pass;

        private SshStream _SSH;
        private bool _Connected = false;
        
        /// <summary>
        /// Only stores the credentials; nothing is opened until Connect, so GetGroupKey and the
        /// getters work on an unconnected shell waiting in the pool's queue.
        /// </summary>
        public DORRATECSshShell(string host, string user, string password)
        {
            m_host = host;
            m_user = user;
            m_pass = password;
        }

        #region Communication Shell Members

        public bool Connect()
        {
            bool success = false;
            try
            {
                // Remote login to Unix system
                Console.WriteLine("Before Connect");
                _SSH = new Tamir.SharpSsh.SshStream(m_host, m_user, m_pass);
				_SSH.Connect();
                Console.WriteLine("After Connect");
				// Echo off and fixed prompts make each reply end at a known marker; PROMPT_COMMAND
				// and PS3 are emptied so nothing else is printed around it.
				string cmd = "stty -echo";
				cmd += ";PS1=" + _MagicPrompt;
				cmd += ";PROMPT_COMMAND=\"\"";
				cmd += ";PS2=\">\"";
				cmd += ";PS3=\"\"";
				cmd += ";PS4=\"+\"";
				cmd += ";echo promptSet";
				// Send modification to prompt
				Send(cmd);
				// Tell SharpSsh to expect modified prompt
				_SSH.Prompt = _MagicPrompt + "$";
				// Don't use command line editing
				_SSH.RemoveTerminalEmulationCharacters = true;
				// Clear all pending output
				string resp = string.Empty;
				// The echoed "clear" marks the end of the setup output: replies are split at each
				// CRLF followed by the marker, and the loop runs until one piece is exactly
				// "clear".
				string endOfClear = "^clear$";
				cmd = "echo clear";
				Send(cmd);
				bool clear = true;
				do
				{
					if (PromptReceive(out resp))
					{
						string[] strArr = Regex.Split(resp, "\r\n" + _MagicPrompt);
						foreach (string s in strArr)
						{
							if (Regex.IsMatch(s, endOfClear))
							{
								clear = false;
							}
						}
					}
				} while (clear && resp != null);

                // Ready only once the marker was read; a failed read leaves the shell unconnected.
                success = !clear;
            }
            catch(Exception e)
            {
                Console.WriteLine(e.ToString());
                success = false;
            }
            _Connected = success;
            return success;
        }

        /// <summary>
        /// Send and Write turn any exception into false, including the null stream before Connect,
        /// so callers must check the result.
        /// </summary>
        public bool Send(string command)
        {
            bool success = false;

            try
            {
                _SSH.Write(command);
                success = true;
            }
            catch(Exception)
            {
                success = false;
            }

            return success;
        }

		public bool Write(string data)
		{
			bool success = false;

			try
			{
                _SSH.Write(Encoding.Default.GetBytes(data));
				success = true;
			}
			catch (Exception)
			{
				success = false;
			}

			return success;
		}

        public bool PromptReceive(out string response)
		{
			bool success = false;

			try
			{
                response = _SSH.ReadResponse();
				success = true;
			}
			catch (Exception)
			{
                response = null;
				success = false;
			}

			return success;
		}

        public void Clear()
        {
        }

        /// <summary>
        /// Same user@host form as TargetsPool's keys: user "ops" on host "srv1" gives "ops@srv1".
        /// </summary>
        public string GetGroupKey()
        {
            return m_user + "@" + m_host;
        }

        public void Discard()
        {
            if (_SSH != null)
            {
                _SSH.Dispose();
            }
        }

        /// <summary>
        /// Reads at most 1024 bytes per call. Returns -1 with a null response if the read throws, 0
        /// with a null response when nothing was read, and otherwise n with those n bytes decoded.
        /// </summary>
        public int NonPromptReceive(out string response)
        {
            int numBytes = -1;
            response = null;

			try
			{
                StringBuilder responseBuilder = new StringBuilder();
                Byte[] buffer = new Byte[1024];

                numBytes = _SSH.Read(buffer, 0, 1024);
				if (numBytes > 0)
				{
                    // Decodes only the numBytes bytes read.
                    responseBuilder.Append(Encoding.Default.GetString(buffer, 0, numBytes));
                    response = responseBuilder.ToString();
				}
			}
			catch (Exception)
			{
			}

			return numBytes;
        }

		/// <summary>
		/// Unlike the I/O methods, these do not catch exceptions, so calling them before Connect
		/// throws.
		/// </summary>
		public void SetPrompt(string prompt)
		{
			_SSH.Prompt = prompt;
		}

		public string GetPrompt()
		{
			return _SSH.Prompt;
		}
		public void Close()
		{
            if (_SSH != null)
            {
                _SSH.Close(); 
            }
		}

        public string GetPassword()
        {
            return m_pass;
        }

        public string GetHost()
        {
            return m_host;
        }

        public string GetUser()
        {
            return m_user;
        }

        #endregion
    }
}
