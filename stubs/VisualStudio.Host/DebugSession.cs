// Part of the stand-in for Visual Studio: its session debug manager. It creates the debug engine
// and the port supplier by their class GUIDs, as COM registration would, launches and attaches,
// binds breakpoints, and drives run control; it prints every event the engine sends.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using GalveVio.VSBridgePackage;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Debugger.Interop;
using Microsoft.VisualStudio.Shell.Interop;

namespace VisualStudio.Host
{
    /// <summary>
    /// Keeps one debugging session for a launch or an attach: Launch and Attach set Engine and
    /// Program, and Event is the callback through which the engine reports back. Event records each
    /// event's name, stores the exit code, and binds any waiting breakpoints once loading
    /// completes. On a stopping event it stores the reporting thread in Thread and sets Stopped,
    /// and it hands synchronous events back to the engine. Breakpoints are numbered from 1 in the
    /// order they were added, and they are bound at once only if loading has already completed. Run
    /// control, frames, locals, evaluation, memory and disassembly then work on the stored Thread
    /// and Program.
    /// </summary>
    public class DebugSession : IDebugEventCallback2
    {
        private readonly List<Breakpoint> _breakpoints = new List<Breakpoint>();
        public IDebugEngine2 Engine;
        public IDebugProgram2 Program;
        public IDebugThread2 Thread;
        public bool Loaded;
        public uint? ExitCode;
        /// <summary>Set each time the program stops; reset when it runs on.</summary>
        public readonly ManualResetEvent Stopped = new ManualResetEvent(false);
        /// <summary>Every event's interface name, in the order they came.</summary>
        public readonly List<string> Events = new List<string>();
        /// <summary>Raised on the engine's thread when the program stops.</summary>
        public event Action Stopping;

        public class Breakpoint
        {
            public string File;
            public uint Line;
            public string Condition;
            public IDebugPendingBreakpoint2 Pending;
        }

        /// <summary>Creates a class of the loaded extension by its COM class GUID.</summary>
        public static object CreateByClassId(string classId)
        {
            System.Reflection.Assembly.Load("BribeVio");
            Guid clsid = new Guid(classId);
            Type type = AppDomain.CurrentDomain.GetAssemblies().SelectMany(LoadableTypes)
                .First(t => t.IsClass && !t.IsAbstract && t.GetCustomAttributes(typeof(GuidAttribute), false).Length > 0 && t.GUID == clsid);
            return Activator.CreateInstance(type);
        }

        private static IEnumerable<Type> LoadableTypes(System.Reflection.Assembly assembly)
        {
            try
            {
                return assembly.GetTypes();
            }
            catch (System.Reflection.ReflectionTypeLoadException e)
            {
                return e.Types.Where(t => t != null);
            }
        }

        /// <summary>Does what Visual Studio's debugger does with a launch target.</summary>
        public int Launch(VsDebugTargetInfo info)
        {
            IDebugPort2 port;
            ErrorHandler.ThrowOnFailure(PortSupplier.AddPort(new PortRequest { Name = info.bstrPortName }, out port));
            Engine = (IDebugEngine2)CreateByClassId(GuidList.EngineClass);
            var launcher = (IDebugEngineLaunch2)Engine;
            IDebugProcess2 process;
            ErrorHandler.ThrowOnFailure(launcher.LaunchSuspended(info.bstrRemoteMachine, port, info.bstrExe, info.bstrArg, info.bstrCurDir,
                null, info.bstrOptions, 0, 0, 0, 0, this, out process));
            ErrorHandler.ThrowOnFailure(launcher.ResumeProcess(process));
            Program = (IDebugProgram2)process;
            int hr = Engine.Attach(new[] { Program }, new[] { (IDebugProgramNode2)process }, 1, this, enum_ATTACH_REASON.ATTACH_REASON_LAUNCH);
            Console.WriteLine("[vs] Attach -> " + hr);
            return hr;
        }

        public void AddBreakpoint(string file, uint line, string condition)
        {
            var breakpoint = new Breakpoint { File = file, Line = line, Condition = condition };
            _breakpoints.Add(breakpoint);
            Console.WriteLine("[vs] breakpoint {0} at {1}:{2}", _breakpoints.Count, file, line);
            if (Loaded)
            {
                Bind(breakpoint);
            }
        }

        private void Bind(Breakpoint breakpoint)
        {
            ErrorHandler.ThrowOnFailure(Engine.CreatePendingBreakpoint(new BreakpointRequest(breakpoint), out breakpoint.Pending));
            Console.WriteLine("[vs] Bind {0}:{1} -> {2}", breakpoint.File, breakpoint.Line, breakpoint.Pending.Bind());
        }

        public Breakpoint GetBreakpoint(int number)
        {
            return _breakpoints[number - 1];
        }

        public void Enable(int number, bool enable)
        {
            Breakpoint breakpoint = GetBreakpoint(number);
            breakpoint.Pending.Enable(enable ? 1 : 0);
            IEnumDebugBoundBreakpoints2 bound;
            if (breakpoint.Pending.EnumBoundBreakpoints(out bound) == VSConstants.S_OK)
            {
                var one = new IDebugBoundBreakpoint2[1];
                uint fetched = 0;
                while (bound.Next(1, one, ref fetched) == VSConstants.S_OK && fetched == 1)
                {
                    Console.WriteLine("[vs] bound breakpoint Enable({0}) -> {1}", enable, one[0].Enable(enable ? 1 : 0));
                }
            }
        }

        public void Continue()
        {
            Stopped.Reset();
            Console.WriteLine("[vs] Continue -> " + Program.Continue(Thread));
        }

        public void Step(enum_STEPKIND kind, enum_STEPUNIT unit)
        {
            Stopped.Reset();
            Console.WriteLine("[vs] Step -> " + Program.Step(Thread, kind, unit));
        }

        /// <summary>The top frame of the stopped thread: function, file and line.</summary>
        public FRAMEINFO TopFrame()
        {
            IEnumDebugFrameInfo2 frames;
            ErrorHandler.ThrowOnFailure(Thread.EnumFrameInfo(enum_FRAMEINFO_FLAGS.FIF_FUNCNAME | enum_FRAMEINFO_FLAGS.FIF_FRAME, 10, out frames));
            var one = new FRAMEINFO[1];
            uint fetched = 0;
            frames.Next(1, one, ref fetched);
            return one[0];
        }

        public static string Where(FRAMEINFO frame)
        {
            IDebugDocumentContext2 document;
            string file = null;
            var begin = new TEXT_POSITION[1];
            if (frame.m_pFrame != null && frame.m_pFrame.GetDocumentContext(out document) == VSConstants.S_OK)
            {
                document.GetName(enum_GETNAME_TYPE.GN_FILENAME, out file);
                if (file != null)
                {
                    document.GetStatementRange(begin, new TEXT_POSITION[1]);
                }
            }
            // Lines are 0-based here; Visual Studio shows them from 1.
            return string.Format("{0} in {1}:{2}", frame.m_bstrFuncName, file, begin[0].dwLine + 1);
        }

        private static readonly Guid LocalsPlusArgs = new Guid("E74721BB-10C0-40F5-807F-920D37F95419");
        private IDebugPortSupplier2 _supplier;

        public IDebugPortSupplier2 PortSupplier
        {
            get { return _supplier ?? (_supplier = (IDebugPortSupplier2)CreateByClassId(GuidList.PortSupplierClass)); }
        }

        public List<FRAMEINFO> Frames()
        {
            IEnumDebugFrameInfo2 frames;
            ErrorHandler.ThrowOnFailure(Thread.EnumFrameInfo(enum_FRAMEINFO_FLAGS.FIF_FUNCNAME | enum_FRAMEINFO_FLAGS.FIF_FRAME, 10, out frames));
            uint count;
            frames.GetCount(out count);
            var all = new FRAMEINFO[count];
            uint fetched = 0;
            frames.Next(count, all, ref fetched);
            return all.Take((int)fetched).ToList();
        }

        public List<DEBUG_PROPERTY_INFO> Locals(int frame)
        {
            Guid filter = LocalsPlusArgs;
            uint count;
            IEnumDebugPropertyInfo2 properties;
            ErrorHandler.ThrowOnFailure(Frames()[frame].m_pFrame.EnumProperties(enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_ALL, 10, ref filter, 0, out count, out properties));
            return Read(properties);
        }

        public static List<DEBUG_PROPERTY_INFO> Children(IDebugProperty2 property)
        {
            Guid filter = Guid.Empty;
            IEnumDebugPropertyInfo2 properties;
            property.EnumChildren(enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_ALL, 10, ref filter, enum_DBG_ATTRIB_FLAGS.DBG_ATTRIB_ALL, null, 0, out properties);
            return Read(properties);
        }

        private static List<DEBUG_PROPERTY_INFO> Read(IEnumDebugPropertyInfo2 properties)
        {
            if (properties == null)
            {
                return new List<DEBUG_PROPERTY_INFO>();
            }
            uint count;
            properties.GetCount(out count);
            var all = new DEBUG_PROPERTY_INFO[count];
            uint fetched;
            properties.Next(count, all, out fetched);
            return all.Take((int)fetched).ToList();
        }

        /// <summary>Evaluates an expression in the top frame, as the watch window does.</summary>
        public IDebugProperty2 Evaluate(string expression)
        {
            IDebugExpressionContext2 context;
            ErrorHandler.ThrowOnFailure(Frames()[0].m_pFrame.GetExpressionContext(out context));
            IDebugExpression2 parsed;
            string error;
            uint position;
            ErrorHandler.ThrowOnFailure(context.ParseText(expression, enum_PARSEFLAGS.PARSE_EXPRESSION, 10, out parsed, out error, out position));
            IDebugProperty2 result;
            ErrorHandler.ThrowOnFailure(parsed.EvaluateSync(enum_EVALFLAGS.EVAL_RETURNVALUE, 0, null, out result));
            return result;
        }

        public static DEBUG_PROPERTY_INFO Info(IDebugProperty2 property)
        {
            var info = new DEBUG_PROPERTY_INFO[1];
            property.GetPropertyInfo(enum_DEBUGPROP_INFO_FLAGS.DEBUGPROP_INFO_ALL, 10, 0, null, 0, info);
            return info[0];
        }

        public byte[] Memory(string expression, uint count)
        {
            IDebugMemoryContext2 start;
            ErrorHandler.ThrowOnFailure(Evaluate(expression).GetMemoryContext(out start));
            IDebugMemoryBytes2 memory;
            ErrorHandler.ThrowOnFailure(Program.GetMemoryBytes(out memory));
            var bytes = new byte[count];
            uint read, unreadable = 0;
            ErrorHandler.ThrowOnFailure(memory.ReadAt(start, count, bytes, out read, ref unreadable));
            return bytes.Take((int)read).ToArray();
        }

        public DisassemblyData[] Disassemble(string expression, uint count)
        {
            IDebugMemoryContext2 start;
            ErrorHandler.ThrowOnFailure(Evaluate(expression).GetMemoryContext(out start));
            IDebugDisassemblyStream2 stream;
            ErrorHandler.ThrowOnFailure(Program.GetDisassemblyStream(enum_DISASSEMBLY_STREAM_SCOPE.DSS_FUNCTION, (IDebugCodeContext2)start, out stream));
            var lines = new DisassemblyData[count];
            uint read;
            stream.Read(count, enum_DISASSEMBLY_STREAM_FIELDS.DSF_ALL, out read, lines);
            return lines.Take((int)read).ToArray();
        }

        public List<IDebugPort2> Ports()
        {
            IEnumDebugPorts2 ports;
            ErrorHandler.ThrowOnFailure(PortSupplier.EnumPorts(out ports));
            uint count;
            ports.GetCount(out count);
            var all = new IDebugPort2[count];
            uint fetched = 0;
            ports.Next(count, all, ref fetched);
            return all.Take((int)fetched).ToList();
        }

        public IDebugPort2 Port(string name)
        {
            return Ports().First(p => { string n; p.GetPortName(out n); return n == name; });
        }

        public List<IDebugProcess2> Processes(string port)
        {
            IEnumDebugProcesses2 processes;
            ErrorHandler.ThrowOnFailure(Port(port).EnumProcesses(out processes));
            uint count;
            processes.GetCount(out count);
            var all = new IDebugProcess2[count];
            uint fetched = 0;
            processes.Next(count, all, ref fetched);
            return all.Take((int)fetched).ToList();
        }

        /// <summary>Attaches the engine to a running process of the port, as Debug > Attach to Process does.</summary>
        public int Attach(string port, uint pid)
        {
            IDebugProcess2 process;
            ErrorHandler.ThrowOnFailure(Port(port).GetProcess(new AD_PROCESS_ID { ProcessIdType = (uint)enum_AD_PROCESS_ID.AD_PROCESS_ID_SYSTEM, dwProcessId = pid }, out process));
            Engine = (IDebugEngine2)CreateByClassId(GuidList.EngineClass);
            Program = (IDebugProgram2)process;
            int hr = Engine.Attach(new[] { Program }, new[] { (IDebugProgramNode2)process }, 1, this, enum_ATTACH_REASON.ATTACH_REASON_USER);
            Console.WriteLine("[vs] Attach -> " + hr);
            return hr;
        }

        public int Event(IDebugEngine2 pEngine, IDebugProcess2 pProcess, IDebugProgram2 pProgram, IDebugThread2 pThread, IDebugEvent2 pEvent, ref Guid riidEvent, uint dwAttrib)
        {
            Guid iid = riidEvent;
            Type type = typeof(IDebugEvent2).Assembly.GetTypes().FirstOrDefault(t => t.IsInterface && t.GUID == iid);
            string name = type == null ? iid.ToString() : type.Name;
            uint threadId = 0;
            if (pThread != null)
            {
                pThread.GetThreadId(out threadId);
            }
            lock (Events)
            {
                Events.Add(name);
            }
            string detail = "";
            var destroy = pEvent as IDebugProgramDestroyEvent2;
            if (destroy != null)
            {
                uint code;
                destroy.GetExitCode(out code);
                ExitCode = code;
                detail = " exit code " + code;
            }
            Console.WriteLine("[vs] event {0} thread {1} attributes {2}{3}", name, threadId, dwAttrib, detail);
            if (pEvent is IDebugLoadCompleteEvent2 && Engine != null)
            {
                Loaded = true;
                foreach (Breakpoint breakpoint in _breakpoints.Where(b => b.Pending == null))
                {
                    Bind(breakpoint);
                }
            }
            if ((dwAttrib & (uint)enum_EVENTATTRIBUTES.EVENT_STOPPING) != 0)
            {
                Thread = pThread;
                Stopped.Set();
                Stopping?.Invoke();
            }
            if (destroy != null)
            {
                Stopped.Set();
            }
            if ((dwAttrib & (uint)enum_EVENTATTRIBUTES.EVENT_SYNCHRONOUS) != 0)
            {
                pEngine.ContinueFromSynchronousEvent(pEvent);
            }
            return VSConstants.S_OK;
        }

        private class PortRequest : IDebugPortRequest2
        {
            public string Name;

            public int GetPortName(out string pbstrPortName)
            {
                pbstrPortName = Name;
                return VSConstants.S_OK;
            }
        }

        /// <summary>A breakpoint request for a file and line, as the editor makes it.</summary>
        private class BreakpointRequest : IDebugBreakpointRequest2, IDebugDocumentPosition2
        {
            private readonly Breakpoint _breakpoint;

            public BreakpointRequest(Breakpoint breakpoint)
            {
                _breakpoint = breakpoint;
            }

            public int GetLocationType(enum_BP_LOCATION_TYPE[] pBPLocationType)
            {
                pBPLocationType[0] = enum_BP_LOCATION_TYPE.BPLT_CODE_FILE_LINE;
                return VSConstants.S_OK;
            }

            public int GetRequestInfo(enum_BPREQI_FIELDS dwFields, BP_REQUEST_INFO[] pBPRequestInfo)
            {
                pBPRequestInfo[0].dwFields = enum_BPREQI_FIELDS.BPREQI_BPLOCATION | enum_BPREQI_FIELDS.BPREQI_CONDITION;
                pBPRequestInfo[0].bpLocation.bpLocationType = (uint)enum_BP_LOCATION_TYPE.BPLT_CODE_FILE_LINE;
                pBPRequestInfo[0].bpLocation.unionmember2 = Marshal.GetIUnknownForObject(this);
                pBPRequestInfo[0].bpCondition.bstrCondition = _breakpoint.Condition;
                pBPRequestInfo[0].bpCondition.styleCondition = enum_BP_COND_STYLE.BP_COND_WHEN_TRUE;
                return VSConstants.S_OK;
            }

            public int GetFileName(out string pbstrFileName)
            {
                pbstrFileName = _breakpoint.File;
                return VSConstants.S_OK;
            }

            public int GetRange(TEXT_POSITION[] pBegPosition, TEXT_POSITION[] pEndPosition)
            {
                pBegPosition[0].dwLine = _breakpoint.Line - 1;
                pEndPosition[0].dwLine = _breakpoint.Line - 1;
                return VSConstants.S_OK;
            }

            public int GetDocument(out IDebugDocument2 ppDoc)
            {
                ppDoc = null;
                return VSConstants.E_NOTIMPL;
            }

            public int IsPositionInDocument(IDebugDocument2 pDoc)
            {
                return VSConstants.E_NOTIMPL;
            }
        }
    }
}
