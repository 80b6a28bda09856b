/*
 * A WinForms console window that other threads both feed and read. Write decodes output bytes and
 * appends them on the window's own UI thread. Typed lines, from the Enter key or from TypeLine,
 * are queued as bytes under a lock and handed out one per Read; Read blocks until a line arrives
 * or Free releases it. Windows come from Create, which gives each one its own STA thread and
 * message loop. Clean empties the queue and resets the free flag, so a later Read blocks again.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow
{
    /// <summary>
    /// The console tool window: shows what the program writes and hands the lines the user types
    /// to Read. It runs its own message loop, so any thread may call it.
    /// </summary>
    public class ConsoleWindowControl : Form, IVSBConsole
    {
        private readonly TextBox _output = new TextBox();
        private readonly TextBox _input = new TextBox();
        /// <summary>
        /// Lines typed but not yet read, each ending in "\n". The queue is also the lock and
        /// monitor object that Read waits on.
        /// </summary>
        private readonly Queue<byte[]> _lines = new Queue<byte[]>();
        /// <summary>
        /// Set by Free so that a waiting Read returns an empty array instead of blocking; Clean
        /// resets it.
        /// </summary>
        private bool _freed;

        private ConsoleWindowControl(int id)
        {
            Text = "Console " + id;
            ClientSize = new Size(640, 360);
            _output.Multiline = true;
            _output.ReadOnly = true;
            _output.ScrollBars = ScrollBars.Vertical;
            _output.Dock = DockStyle.Fill;
            _output.Font = new Font(FontFamily.GenericMonospace, 9F);
            _input.Dock = DockStyle.Bottom;
            _input.KeyDown += Input_KeyDown;
            Controls.Add(_output);
            Controls.Add(_input);
        }

        /// <summary>Creates the window on a thread of its own that runs its message loop.</summary>
        internal static ConsoleWindowControl Create(int id)
        {
            ConsoleWindowControl window = null;
            var ready = new ManualResetEvent(false);
            var thread = new Thread(() =>
            {
                window = new ConsoleWindowControl(id);
                // Reading Handle creates the window handle on this thread, so Invoke and
                // BeginInvoke from other threads work as soon as Create returns.
                IntPtr handle = window.Handle;
                ready.Set();
                // Application.Run with no form keeps the message loop running while the window is
                // hidden. The thread is a background thread, so it does not keep the process
                // alive.
                Application.Run();
            });
            thread.IsBackground = true;
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            // Once the event is set, window is assigned and its handle exists.
            ready.WaitOne();
            return window;
        }

        /// <summary>The text the window shows.</summary>
        public string OutputText
        {
            // Invoke is synchronous, because the text box must be read on the UI thread and the
            // value returned to the caller.
            get { return (string)Invoke(new Func<string>(() => _output.Text)); }
        }

        /// <summary>Hands a line to Read as if the user typed it.</summary>
        public void TypeLine(string line)
        {
            lock (_lines)
            {
                _lines.Enqueue(Encoding.Default.GetBytes(line + "\n"));
                // PulseAll wakes every waiting Read. Each one rechecks the queue, so only one of
                // them takes a given line.
                Monitor.PulseAll(_lines);
            }
        }

        private void Input_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                TypeLine(_input.Text);
                _input.Clear();
                // Stops the Enter key from also reaching the text box.
                e.SuppressKeyPress = true;
            }
        }

        public new void Show()
        {
            BeginInvoke(new Action(() => { base.Show(); Activate(); _input.Focus(); }));
        }

        public void Clean()
        {
            lock (_lines)
            {
                _lines.Clear();
                _freed = false;
            }
            BeginInvoke(new Action(() => _output.Clear()));
        }

        public void Free()
        {
            lock (_lines)
            {
                _freed = true;
                Monitor.PulseAll(_lines);
            }
        }

        public byte[] Read()
        {
            lock (_lines)
            {
                while (_lines.Count == 0 && !_freed)
                {
                    Monitor.Wait(_lines);
                }
                // Queued lines are returned first even after Free. Once Free is set and the queue
                // is empty, Read returns zero bytes.
                return _lines.Count > 0 ? _lines.Dequeue() : new byte[0];
            }
        }

        public void Write(byte[] data)
        {
            // CRLF is folded to LF first so it is not doubled. For example, "a\r\nb\n" becomes
            // "a", NewLine, "b", NewLine.
            string text = Encoding.Default.GetString(data).Replace("\r\n", "\n").Replace("\n", Environment.NewLine);
            BeginInvoke(new Action(() => _output.AppendText(text)));
        }

        /// <summary>Closing the tool window only hides it.</summary>
        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // Only a close by the user is cancelled; a close for any other reason still goes
            // ahead.
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                Hide();
            }
            base.OnFormClosing(e);
        }
    }
}
