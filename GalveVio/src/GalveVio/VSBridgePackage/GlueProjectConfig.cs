/*
 * Launches the project's program in one of two ways, chosen from the launch flags Visual Studio
 * passes. Without debugging, ExecuteEngine runs the project's command on the remote target and
 * wires it to console window 0. With debugging, it fills a VsDebugTargetInfo that names the custom
 * engine and port supplier, marshals it to unmanaged memory and hands it to the shell debugger.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Package;
using Microsoft.VisualStudio.Shell.Interop;
using GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow;

namespace GalveVio.VSBridgePackage
{
    /// <summary>
    /// The project's configuration: Start runs the command on the target with its I/O in the
    /// console window, Start Debugging hands the program to the remote debug engine.
    /// </summary>
    public class GlueProjectConfig : ProjectConfig
    {
        public GlueProjectConfig(GlueProjectNode project, string configuration)
            : base(project, configuration)
        {
        }

        public override int DebugLaunch(uint grfLaunch)
        {
            var project = (GlueProjectNode)ProjectMgr;
            // DBGLAUNCH_NoDebug is set for Start Without Debugging. In the other case the flags
            // pass unchanged into info.grfLaunch.
            if ((grfLaunch & (uint)__VSDBGLAUNCHFLAGS.DBGLAUNCH_NoDebug) != 0)
            {
                return new ExecuteEngine(project.Command, project.CommandArgs, project.WorkingDir,
                    DORRATECConsoleWindowProvider.Instance.getConsoleWindow(0), project.RemoteTarget).Execute();
            }

            var info = new VsDebugTargetInfo();
            info.cbSize = (uint)Marshal.SizeOf(info);
            info.dlo = DEBUG_LAUNCH_OPERATION.DLO_CreateProcess;
            info.grfLaunch = grfLaunch;
            info.bstrExe = project.Command;
            info.bstrArg = project.CommandArgs;
            info.bstrCurDir = project.WorkingDir;
            info.bstrRemoteMachine = project.RemoteTarget.HostNameOrIP;
            info.bstrPortName = project.RemoteTarget.ToString();
            info.clsidCustom = new Guid(GuidList.Engine);
            info.clsidPortSupplier = new Guid(GuidList.PortSupplier);
            // The engine gets the target user, the host, both source folders and the program name
            // as semicolon-separated key=value pairs. consoleid 0 is the same console window that
            // the no-debug path uses.
            info.bstrOptions = String.Format("user={0};host={1};dospath={2};unixpath={3};programname={4};consoleid={5}",
                project.RemoteTarget.UserName, project.RemoteTarget.HostNameOrIP, project.WindowsSrcDir,
                project.UnixSrcDir, project.Command, 0);

            var debugger = (IVsDebugger)project.Package.GetService(typeof(SVsShellDebugger));
            // LaunchDebugTargets takes a pointer to an array of structures, here just one. In the
            // finally block, DestroyStructure frees the strings that StructureToPtr allocated, and
            // only then is the block itself freed, even if the launch throws.
            IntPtr targets = Marshal.AllocCoTaskMem((int)info.cbSize);
            try
            {
                Marshal.StructureToPtr(info, targets, false);
                return debugger.LaunchDebugTargets(1, targets);
            }
            finally
            {
                Marshal.DestroyStructure(targets, typeof(VsDebugTargetInfo));
                Marshal.FreeCoTaskMem(targets);
            }
        }
    }
}
