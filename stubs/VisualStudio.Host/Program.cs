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
    /// <summary>
    /// Reads typed commands on a background thread and runs each one through Invoke on the thread
    /// that owns a hidden form, so every call into the package comes from a single STA thread. The
    /// constructor registers the solution, project-type and debugger services; "load" sites the
    /// package, and the debugger service's Launch goes to the current DebugSession. Session()
    /// starts a new session once the previous program has exited, and any exception a command
    /// throws is printed and does not stop the loop.
    /// </summary>
    public class Program
    {
        private readonly Services _services = new Services();
        private readonly Solution _solution = new Solution();
        private readonly ProjectTypes _projectTypes = new ProjectTypes();
        private readonly Debugger _debugger = new Debugger();
        private GlueProjectPackage _package;
        private ProjectNode _project;
        private DebugSession _session;
        private int _localsFrame;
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
            "load", "solution <folder>", "targets", "new <destination folder>", "open <project file>", "edit <file>", "run", "debug", "close",
            "update new|none", "break <file>:<line> [condition]", "enable|disable|delete <n>", "continue",
            "step into|over|out|instruction", "pause", "where", "terminate", "threads", "bt", "locals [frame]",
            "expand <name>", "print <expression>", "set <name> <value>", "memory <expression> <count>",
            "disasm <expression> <count>", "ports", "processes <port>", "attach <port> <pid>", "quit"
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
                // The engine adds its log folder's name to this without a separator.
                renlatix.SetValue("DataDir", dataDir + Path.DirectorySeparatorChar);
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
                    case "new": New(argument); break;
                    case "open": Open(argument); break;
                    case "edit":
                        // What automation's ProjectItem.Open does for a file of the open project.
                        ((OAFileItem)_project.Files.Single(f => f.ItemNode.GetMetadata("Include") == argument).GetAutomationObject())
                            .Open(EnvDTE.Constants.vsViewKindPrimary);
                        break;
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
                    case "threads": Threads(); break;
                    case "bt": _session.Frames().ForEach(f => Console.WriteLine("[vs]   " + DebugSession.Where(f))); break;
                    case "locals": Show(_session.Locals(_localsFrame = argument == null ? 0 : int.Parse(argument))); break;
                    case "expand": Expand(argument); break;
                    case "print": Show(new List<DEBUG_PROPERTY_INFO> { DebugSession.Info(_session.Evaluate(argument)) }); break;
                    case "set": SetValue(argument); break;
                    case "memory": Console.WriteLine("[vs]   " + BitConverter.ToString(_session.Memory(argument.Split(' ')[0], uint.Parse(argument.Split(' ')[1])))); break;
                    case "disasm": Disassemble(argument); break;
                    case "ports": Session().Ports().ForEach(p => { string n; p.GetPortName(out n); Console.WriteLine("[vs]   port " + n); }); break;
                    case "processes": Processes(argument); break;
                    case "attach": Session().Attach(argument.Split(' ')[0], uint.Parse(argument.Split(' ')[1])); break;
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

        /// <summary>
        /// What the template engine does for File > New Project: runs the template's wizard, writes
        /// the project file from the package's template with every $...$ replaced, and opens it.
        /// </summary>
        private void New(string destination)
        {
            destination = Path.GetFullPath(destination);
            var replacements = new Dictionary<string, string> { { "$destinationdirectory$", destination } };
            // Only the destination folder is given here, with no automation object and no custom
            // parameters, and only RunStarted is called on the wizard; the template engine fills
            // in its own reserved parameters, such as the project name, and also calls the
            // wizard's later steps.
            new VSBridgeProjectWizard.RemoteBuildWizard().RunStarted(null, replacements, Microsoft.VisualStudio.TemplateWizard.WizardRunKind.AsNewProject, null);
            foreach (var pair in replacements)
            {
                Console.WriteLine("[vs]   {0} = {1}", pair.Key, pair.Key == "$WizardTargetPWD$" ? "***" : pair.Value);
            }
            destination = replacements["$destinationdirectory$"];
            string template = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "RemoteProject.vsbproj"));
            // Any $...$ token that neither the wizard nor the destination entry supplies is
            // replaced with an empty string.
            string text = System.Text.RegularExpressions.Regex.Replace(template, @"\$\w+\$", m =>
            {
                string value;
                return replacements.TryGetValue(m.Value, out value) ? System.Security.SecurityElement.Escape(value) : "";
            });
            Directory.CreateDirectory(destination);
            string file = Path.Combine(destination, Path.GetFileName(destination.TrimEnd('/')) + ".vsbproj");
            File.WriteAllText(file, text);
            Console.WriteLine("[vs] wrote " + file);
            Open(file);
        }

        private void Open(string file)
        {
            // The one registered factory is used whatever the file's extension, and Single()
            // throws if none or more than one factory is registered; Visual Studio picks the
            // factory registered for the project file's type.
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
            // The first configuration the provider returns is launched, not the active solution
            // configuration that Visual Studio would use.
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

        private void Threads()
        {
            IEnumDebugThreads2 threads;
            _session.Program.EnumThreads(out threads);
            var one = new IDebugThread2[1];
            uint fetched = 0;
            while (threads.Next(1, one, ref fetched) == VSConstants.S_OK && fetched == 1)
            {
                var properties = new THREADPROPERTIES[1];
                int hr = one[0].GetThreadProperties(enum_THREADPROPERTY_FIELDS.TPF_ID | enum_THREADPROPERTY_FIELDS.TPF_NAME, properties);
                string location = null;
                try
                {
                    var where = new THREADPROPERTIES[1];
                    one[0].GetThreadProperties(enum_THREADPROPERTY_FIELDS.TPF_LOCATION, where);
                    location = where[0].bstrLocation;
                }
                catch (Exception e)
                {
                    location = "(no location: " + e.GetType().Name + ")";
                }
                Console.WriteLine("[vs]   thread {0} {1} at {2}", properties[0].dwThreadId, properties[0].bstrName, location);
            }
        }

        private static void Show(List<DEBUG_PROPERTY_INFO> properties)
        {
            foreach (DEBUG_PROPERTY_INFO p in properties)
            {
                Console.WriteLine("[vs]   {0} = {1} ({2})", p.bstrName, p.bstrValue, p.bstrType);
            }
        }

        /// <summary>"expand s.origin": the children of a local of the frame last listed, or of a child of it.</summary>
        private void Expand(string name)
        {
            string[] path = name.Split('.');
            DEBUG_PROPERTY_INFO current = _session.Locals(_localsFrame).First(p => p.bstrName == path[0]);
            foreach (string part in path.Skip(1))
            {
                current = DebugSession.Children(current.pProperty).First(p => p.bstrName == part);
            }
            Show(DebugSession.Children(current.pProperty));
        }

        private void SetValue(string argument)
        {
            string[] parts = argument.Split(new[] { ' ' }, 2);
            Console.WriteLine("[vs] SetValueAsString -> " + _session.Evaluate(parts[0]).SetValueAsString(parts[1], 10, 0));
        }

        private void Disassemble(string argument)
        {
            string[] parts = argument.Split(' ');
            foreach (DisassemblyData line in _session.Disassemble(parts[0], uint.Parse(parts[1])))
            {
                Console.WriteLine("[vs]   {0} <+{1}> {2}", line.bstrAddress, line.bstrAddressOffset, line.bstrOpcode);
            }
        }

        private void Processes(string port)
        {
            foreach (IDebugProcess2 process in Session().Processes(port))
            {
                var id = new AD_PROCESS_ID[1];
                process.GetPhysicalProcessId(id);
                string name;
                process.GetName(enum_GETNAME_TYPE.GN_FILENAME, out name);
                Console.WriteLine("[vs]   {0} {1}", id[0].dwProcessId, name);
            }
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
