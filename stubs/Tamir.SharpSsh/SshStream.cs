// Stand-in for Tamir.SharpSsh.SshStream (the SharpSsh library, not served by any registry).
// Only the members the project calls; the work is handed on to SSH.NET's shell on a pseudo-terminal.
using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Renci.SshNet;

namespace Tamir.SharpSsh
{
    public class SshStream : IDisposable
    {
        private static readonly Regex _TerminalEscape =
            new Regex(@"\x1B(\[[0-?]*[ -/]*[@-~]|\][^\x07\x1B]*(\x07|\x1B\\)|[()][0-9A-Za-z]|[=>])");

        private readonly SshClient _Client;
        private ShellStream _Shell;
        private readonly Decoder _Decoder = Encoding.Default.GetDecoder();
        private readonly StringBuilder _Pending = new StringBuilder();
        private bool _Disposed;

        public SshStream(string host, string user, string password)
        {
            _Client = new SshClient(host, user, password);
        }

        /// <summary>Regular expression that ends a response read by ReadResponse.</summary>
        public string Prompt { get; set; }

        /// <summary>Strips terminal escape sequences from what ReadResponse returns.</summary>
        public bool RemoveTerminalEmulationCharacters { get; set; }

        public void Connect()
        {
            _Client.Connect();
            _Shell = _Client.CreateShellStream("dumb", 1000, 24, 0, 0, 65536);
        }

        /// <summary>Sends a command line.</summary>
        public void Write(string data)
        {
            Write(Encoding.Default.GetBytes(data + "\n"));
        }

        public void Write(byte[] data)
        {
            _Shell.Write(data, 0, data.Length);
            _Shell.Flush();
        }

        /// <summary>Reads until Prompt matches; returns the text up to and including the match.</summary>
        public string ReadResponse()
        {
            var prompt = new Regex(Prompt);
            var buffer = new byte[4096];
            while (true)
            {
                if (RemoveTerminalEmulationCharacters)
                {
                    string clean = _TerminalEscape.Replace(_Pending.ToString(), "");
                    _Pending.Clear().Append(clean);
                }
                Match match = prompt.Match(_Pending.ToString());
                if (match.Success)
                {
                    int end = match.Index + match.Length;
                    string response = _Pending.ToString(0, end);
                    _Pending.Remove(0, end);
                    return response;
                }
                int count = _Shell.Read(buffer, 0, buffer.Length);
                if (count <= 0)
                {
                    throw new IOException("The shell is closed");
                }
                var chars = new char[_Decoder.GetCharCount(buffer, 0, count)];
                _Decoder.GetChars(buffer, 0, count, chars, 0);
                _Pending.Append(chars);
            }
        }

        /// <summary>Returns raw output bytes, first those left over by ReadResponse.</summary>
        public int Read(byte[] buffer, int offset, int count)
        {
            if (_Pending.Length > 0)
            {
                byte[] pending = Encoding.Default.GetBytes(_Pending.ToString());
                int taken = Math.Min(count, pending.Length);
                Array.Copy(pending, 0, buffer, offset, taken);
                _Pending.Clear().Append(Encoding.Default.GetString(pending, taken, pending.Length - taken));
                return taken;
            }
            return _Shell.Read(buffer, offset, count);
        }

        public void Close()
        {
            if (_Disposed)
            {
                return;
            }
            if (_Shell != null)
            {
                _Shell.Close();
            }
            _Client.Disconnect();
        }

        /// <summary>May be called more than once.</summary>
        public void Dispose()
        {
            Close();
            _Disposed = true;
            _Client.Dispose();
        }
    }
}
