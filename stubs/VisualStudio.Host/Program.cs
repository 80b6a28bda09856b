// Stand-in for Visual Studio: a console program with typed commands that does only what Visual
// Studio does for this extension, and prints what the extension calls back.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using CMD;
using GalveVio.VSBridgePackage;
using GalveVio.VSBridgePackage.PropertyEditors.UI;
using GarriRex.Glue.GlueToVSPackage.UI;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Package;
using Microsoft.VisualStudio.Package.Automation;
using Microsoft.VisualStudio.Debugger.Interop;
using Microsoft.VisualStudio.Shell.Interop;
using Microsoft.Win32;

namespace VisualStudio.Host
{
    public class Program
    {
        private readonly Services _services = new Services();
        private readonly Solution _solution = new Solution();
        private readonly ProjectTypes _projectTypes = new ProjectTypes();
        private readonly Debugger _debugger = new Debugger();
        private GlueProjectPackage _package;
        private ProjectNode _project;
        private DebugSession _session;
        private Form _ui;

        private Program()
        {
            _services.Add(_solution, typeof(SVsSolution), typeof(IVsSolution));
            _services.Add(_projectTypes, typeof(SVsRegisterProjectTypes), typeof(IVsRegisterProjectTypes));
            _services.Add(_debugger, typeof(SVsShellDebugger), typeof(IVsDebugger));
            OAFileItem.Opening += (file, view) => Console.WriteLine("[vs] open {0} in view {1}", file, view);
            _debugger.Launch = info => Session().Launch(info);
        }

        [STAThread]
        public static void Main(string[] args)
        {
            Register();
            var program = new Program();
            var ui = program._ui = new Form();
            IntPtr handle = ui.Handle;
            var reader = new Thread(() =>
            {
                Console.WriteLine("Visual Studio stand-in. Commands: " + string.Join(", ", Commands));
                string line;
                while (Prompt() && (line = Console.ReadLine()) != null && line.Trim() != "quit")
                {
                    ui.Invoke(new Action(() => program.Execute(line.Trim())));
                }
                ui.Invoke(new Action(Application.ExitThread));
            });
            reader.IsBackground = true;
            reader.Start();
            Application.Run();
            Environment.Exit(0);
        }

        private static readonly string[] Commands =
        {
            "load", "solution <folder>", "targets", "open <project file>", "run", "debug", "close",
            "update new|none", "break <file>:<line> [condition]", "enable|disable|delete <n>", "continue",
            "step into|over|out|instruction", "pause", "where", "terminate", "quit"
        };

        private static bool Prompt()
        {
            Console.Write("vs> ");
            return true;
        }

        /// <summary>The registration an installer makes.</summary>
        private static void Register()
        {
            RegistryKey renlatix = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Renlatix");
            if (renlatix.GetValue("DataDir") == null)
            {
                string dataDir = Path.Combine(Path.GetTempPath(), "vsbridge");
                Directory.CreateDirectory(dataDir);
                renlatix.SetValue("DataDir", dataDir);
            }
            if (renlatix.GetValue("LogLevel") == null)
            {
                renlatix.SetValue("LogLevel", 1);
            }
            RegistryKey cygwin = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Cygwin\setup");
            if (cygwin.GetValue("rootdir") == null)
            {
                cygwin.SetValue("rootdir", "/");
            }
        }

        private void Execute(string line)
        {
            string[] words = line.Split(new[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
            if (words.Length == 0)
            {
                return;
            }
            string argument = words.Length > 1 ? words[1] : null;
            try
            {
                switch (words[0])
                {
                    case "load": Load(); break;
                    case "solution": OpenSolution(argument); break;
                    case "targets": new TargetSettingsDialog().ShowDialog(); break;
                    case "open": Open(argument); break;
                    case "run": Launch((uint)__VSDBGLAUNCHFLAGS.DBGLAUNCH_NoDebug); break;
                    case "debug": Launch(0); break;
                    case "close": Close(); break;
                    case "update": Update(argument); break;
                    case "break": Break(argument); break;
                    case "enable": _session.Enable(int.Parse(argument), true); break;
                    case "disable": _session.Enable(int.Parse(argument), false); break;
                    case "delete": Console.WriteLine("[vs] Delete -> " + _session.GetBreakpoint(int.Parse(argument)).Pending.Delete()); break;
                    case "continue": _session.Continue(); break;
                    case "step": _session.Step(StepKinds[argument], argument == "instruction" ? enum_STEPUNIT.STEP_INSTRUCTION : enum_STEPUNIT.STEP_LINE); break;
                    case "pause": Console.WriteLine("[vs] CauseBreak -> " + _session.Program.CauseBreak()); break;
                    case "where": ShowStop(); break;
                    case "terminate": Console.WriteLine("[vs] TerminateProcess -> " + ((IDebugEngineLaunch2)_session.Engine).TerminateProcess((IDebugProcess2)_session.Program)); break;
                    default: Console.WriteLine("unknown command; commands: " + string.Join(", ", Commands)); break;
                }
            }
            catch (Exception e)
            {
                Console.WriteLine("[vs] error: " + e);
            }
        }

        private void Load()
        {
            _package = new GlueProjectPackage();
            Console.WriteLine("[vs] SetSite -> " + ((IVsPackage)_package).SetSite(_services));
        }

        private void OpenSolution(string folder)
        {
            _solution.Directory = Path.GetFullPath(folder);
            foreach (IVsSolutionEvents listener in _solution.Listeners)
            {
                Console.WriteLine("[vs] OnAfterOpenSolution -> " + listener.OnAfterOpenSolution(null, 0));
            }
        }

        private void Open(string file)
        {
            IVsProjectFactory factory = _projectTypes.Factories.Values.Single();
            Guid iid = VSConstants.IID_IUnknown;
            IntPtr pointer;
            int canceled;
            int hr = factory.CreateProject(Path.GetFullPath(file), Path.GetDirectoryName(Path.GetFullPath(file)),
                Path.GetFileNameWithoutExtension(file), (uint)__VSCREATEPROJFLAGS.CPF_OPENFILE, ref iid, out pointer, out canceled);
            Console.WriteLine("[vs] CreateProject -> " + hr);
            _project = (ProjectNode)System.Runtime.InteropServices.Marshal.GetObjectForIUnknown(pointer);
            Console.WriteLine("[vs] project {0}: {1}, automation {2}, files: {3}", _project.FileName, _project.GetType().Name,
                _project.GetAutomationObject().GetType().Name,
                string.Join(", ", _project.Files.Select(f => f.ItemNode.GetMetadata("Include") + " (" + f.GetAutomationObject().GetType().Name + ")")));
        }

        private void Launch(uint flags)
        {
            IVsCfgProvider provider;
            ((IVsGetCfgProvider)_project).GetCfgProvider(out provider);
            var configs = new IVsCfg[1];
            provider.GetCfgs(1, configs, new uint[1], null);
            Console.WriteLine("[vs] DebugLaunch -> " + ((IVsDebuggableProjectCfg)configs[0]).DebugLaunch(flags));
        }

        private void Close()
        {
            Console.WriteLine("[vs] Close -> " + _project.Close());
            _project = null;
        }

        private static readonly Dictionary<string, enum_STEPKIND> StepKinds = new Dictionary<string, enum_STEPKIND>
        {
            { "into", enum_STEPKIND.STEP_INTO }, { "over", enum_STEPKIND.STEP_OVER },
            { "out", enum_STEPKIND.STEP_OUT }, { "instruction", enum_STEPKIND.STEP_INTO }
        };

        /// <summary>"break Z:\src\main.c:12 i>2": a breakpoint at a Windows path and line, with an optional condition.</summary>
        private void Break(string argument)
        {
            string[] parts = argument.Split(new[] { ' ' }, 2);
            int colon = parts[0].LastIndexOf(':');
            Session().AddBreakpoint(parts[0].Substring(0, colon), uint.Parse(parts[0].Substring(colon + 1)), parts.Length > 1 ? parts[1] : null);
        }

        /// <summary>The session that the next launch uses, with the breakpoints set so far.</summary>
        private DebugSession Session()
        {
            if (_session == null || _session.ExitCode != null)
            {
                _session = new DebugSession();
                // The engine's reader finishes the stop record before the stack is asked for.
                _session.Stopping += () => _ui.BeginInvoke(new Action(() => { Thread.Sleep(200); ShowStop(); }));
            }
            return _session;
        }

        private void ShowStop()
        {
            if (_session.Thread != null && _session.ExitCode == null)
            {
                Console.WriteLine("[vs] stopped at " + DebugSession.Where(_session.TopFrame()));
            }
        }

        private void Update(string kind)
        {
            var result = new AutoUpdateResult { IsNewVersionAvailable = kind == "new" };
            if (result.IsNewVersionAvailable)
            {
                result.AvailableRelease = new Release { Path = "VSBridge", Version = new Version(2, 1, 0, 7), NavigateUrl = "http://localhost/vsbridge" };
            }
            NewVersionAvailableForm.Show(result);
        }
    }
}
