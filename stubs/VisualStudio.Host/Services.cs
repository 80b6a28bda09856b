// Part of the stand-in for Visual Studio: the shell services the package asks for (the solution,
// project type registration, the debugger), handed out through an OLE service provider.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Shell.Interop;
using IOleServiceProvider = Microsoft.VisualStudio.OLE.Interop.IServiceProvider;

namespace VisualStudio.Host
{
    public class Services : IOleServiceProvider
    {
        private readonly Dictionary<Guid, object> _services = new Dictionary<Guid, object>();

        public void Add(object service, params Type[] types)
        {
            foreach (Type type in types)
            {
                _services[type.GUID] = service;
            }
        }

        public int QueryService(ref Guid guidService, ref Guid riid, out IntPtr ppvObject)
        {
            object service;
            if (!_services.TryGetValue(guidService, out service))
            {
                Console.WriteLine("[vs] service not offered: " + guidService);
                ppvObject = IntPtr.Zero;
                return VSConstants.E_NOINTERFACE;
            }
            // riid is ignored here, and the IUnknown of the service object comes back whatever
            // interface was asked for, unlike a Visual Studio service provider, which hands back
            // the interface named by riid.
            ppvObject = Marshal.GetIUnknownForObject(service);
            return VSConstants.S_OK;
        }
    }

    public class ProjectTypes : IVsRegisterProjectTypes
    {
        public readonly Dictionary<Guid, IVsProjectFactory> Factories = new Dictionary<Guid, IVsProjectFactory>();

        public int RegisterProjectType(ref Guid rguidProjType, IVsProjectFactory pVsPF, out uint pdwCookie)
        {
            Console.WriteLine("[vs] RegisterProjectType {0} {1}", rguidProjType, pVsPF.GetType().FullName);
            Factories[rguidProjType] = pVsPF;
            pdwCookie = (uint)Factories.Count;
            return VSConstants.S_OK;
        }

        /// <summary>
        /// Unregistering does nothing here and fails with E_NOTIMPL, unlike Visual Studio, which
        /// removes the factory registered under that cookie.
        /// </summary>
        public int UnregisterProjectType(uint dwCookie) { return VSConstants.E_NOTIMPL; }
    }

    public class Solution : IVsSolution
    {
        public readonly List<IVsSolutionEvents> Listeners = new List<IVsSolutionEvents>();
        public string Directory;

        public int GetSolutionInfo(out string pbstrSolutionDirectory, out string pbstrSolutionFile, out string pbstrUserOptsFile)
        {
            pbstrSolutionDirectory = Directory;
            // The solution file and user options file are always null here, unlike Visual Studio,
            // which gives their paths while a solution is open.
            pbstrSolutionFile = pbstrUserOptsFile = null;
            return VSConstants.S_OK;
        }

        public int AdviseSolutionEvents(IVsSolutionEvents pSink, out uint pdwCookie)
        {
            Console.WriteLine("[vs] AdviseSolutionEvents " + pSink.GetType().FullName);
            Listeners.Add(pSink);
            pdwCookie = (uint)Listeners.Count;
            return VSConstants.S_OK;
        }

        /// <summary>
        /// Every IVsSolution member from here on fails with E_NOTIMPL and default outputs in this
        /// stub, unlike Visual Studio, where they act on the open solution.
        /// </summary>
        public int GetProjectEnum(uint grfEnumFlags, ref System.Guid rguidEnumOnlyThisType, out IEnumHierarchies ppenum) { ppenum = default; return VSConstants.E_NOTIMPL; }
        public int CreateProject(ref System.Guid rguidProjectType, string lpszMoniker, string lpszLocation, string lpszName, uint grfCreateFlags, ref System.Guid iidProject, out System.IntPtr ppProject) { ppProject = default; return VSConstants.E_NOTIMPL; }
        public int GenerateUniqueProjectName(string lpszRoot, out string pbstrProjectName) { pbstrProjectName = default; return VSConstants.E_NOTIMPL; }
        public int GetProjectOfGuid(ref System.Guid rguidProjectID, out IVsHierarchy ppHierarchy) { ppHierarchy = default; return VSConstants.E_NOTIMPL; }
        public int GetGuidOfProject(IVsHierarchy pHierarchy, out System.Guid pguidProjectID) { pguidProjectID = default; return VSConstants.E_NOTIMPL; }
        public int UnadviseSolutionEvents(uint dwCookie) { return VSConstants.E_NOTIMPL; }
        public int SaveSolutionElement(uint grfSaveOpts, IVsHierarchy pHier, uint docCookie) { return VSConstants.E_NOTIMPL; }
        public int CloseSolutionElement(uint grfCloseOpts, IVsHierarchy pHier, uint docCookie) { return VSConstants.E_NOTIMPL; }
        public int GetProjectOfProjref(string pszProjref, out IVsHierarchy ppHierarchy, out string pbstrUpdatedProjref, VSUPDATEPROJREFREASON[] puprUpdateReason) { ppHierarchy = default; pbstrUpdatedProjref = default; return VSConstants.E_NOTIMPL; }
        public int GetProjrefOfProject(IVsHierarchy pHierarchy, out string pbstrProjref) { pbstrProjref = default; return VSConstants.E_NOTIMPL; }
        public int GetProjectInfoOfProjref(string pszProjref, int propid, out object pvar) { pvar = default; return VSConstants.E_NOTIMPL; }
        public int AddVirtualProject(IVsHierarchy pHierarchy, uint grfAddVPFlags) { return VSConstants.E_NOTIMPL; }
        public int GetItemOfProjref(string pszProjref, out IVsHierarchy ppHierarchy, out uint pitemid, out string pbstrUpdatedProjref, VSUPDATEPROJREFREASON[] puprUpdateReason) { ppHierarchy = default; pitemid = default; pbstrUpdatedProjref = default; return VSConstants.E_NOTIMPL; }
        public int GetProjrefOfItem(IVsHierarchy pHierarchy, uint itemid, out string pbstrProjref) { pbstrProjref = default; return VSConstants.E_NOTIMPL; }
        public int GetItemInfoOfProjref(string pszProjref, int propid, out object pvar) { pvar = default; return VSConstants.E_NOTIMPL; }
        public int GetProjectOfUniqueName(string pszUniqueName, out IVsHierarchy ppHierarchy) { ppHierarchy = default; return VSConstants.E_NOTIMPL; }
        public int GetUniqueNameOfProject(IVsHierarchy pHierarchy, out string pbstrUniqueName) { pbstrUniqueName = default; return VSConstants.E_NOTIMPL; }
        public int GetProperty(int propid, out object pvar) { pvar = default; return VSConstants.E_NOTIMPL; }
        public int SetProperty(int propid, object var) { return VSConstants.E_NOTIMPL; }
        public int OpenSolutionFile(uint grfOpenOpts, string pszFilename) { return VSConstants.E_NOTIMPL; }
        public int QueryEditSolutionFile(out uint pdwEditResult) { pdwEditResult = default; return VSConstants.E_NOTIMPL; }
        public int CreateSolution(string lpszLocation, string lpszName, uint grfCreateFlags) { return VSConstants.E_NOTIMPL; }
        public int GetProjectFactory(uint dwReserved, System.Guid[] pguidProjectType, string pszMkProject, out IVsProjectFactory ppProjectFactory) { ppProjectFactory = default; return VSConstants.E_NOTIMPL; }
        public int GetProjectTypeGuid(uint dwReserved, string pszMkProject, out System.Guid pguidProjectType) { pguidProjectType = default; return VSConstants.E_NOTIMPL; }
        public int OpenSolutionViaDlg(string pszStartDirectory, int fDefaultToAllProjectsFilter) { return VSConstants.E_NOTIMPL; }
        public int AddVirtualProjectEx(IVsHierarchy pHierarchy, uint grfAddVPFlags, ref System.Guid rguidProjectID) { return VSConstants.E_NOTIMPL; }
        public int QueryRenameProject(IVsProject pProject, string pszMkOldName, string pszMkNewName, uint dwReserved, out int pfRenameCanContinue) { pfRenameCanContinue = default; return VSConstants.E_NOTIMPL; }
        public int OnAfterRenameProject(IVsProject pProject, string pszMkOldName, string pszMkNewName, uint dwReserved) { return VSConstants.E_NOTIMPL; }
        public int RemoveVirtualProject(IVsHierarchy pHierarchy, uint grfRemoveVPFlags) { return VSConstants.E_NOTIMPL; }
        public int CreateNewProjectViaDlg(string pszExpand, string pszSelect, uint dwReserved) { return VSConstants.E_NOTIMPL; }
        public int GetVirtualProjectFlags(IVsHierarchy pHierarchy, out uint pgrfAddVPFlags) { pgrfAddVPFlags = default; return VSConstants.E_NOTIMPL; }
        public int GenerateNextDefaultProjectName(string pszBaseName, string pszLocation, out string pbstrProjectName) { pbstrProjectName = default; return VSConstants.E_NOTIMPL; }
        public int GetProjectFilesInSolution(uint grfGetOpts, uint cProjects, string[] rgbstrProjectNames, out uint pcProjectsFetched) { pcProjectsFetched = default; return VSConstants.E_NOTIMPL; }
        public int CanCreateNewProjectAtLocation(int fCreateNewSolution, string pszFullProjectFilePath, out int pfCanCreate) { pfCanCreate = default; return VSConstants.E_NOTIMPL; }
    }

    public class Debugger : IVsDebugger
    {
        /// <summary>What Visual Studio's debugger does with a launch; the host sets it.</summary>
        public Func<VsDebugTargetInfo, int> Launch;

        /// <summary>
        /// Only the first of the cTargets entries is read here, unlike Visual Studio, which
        /// launches every entry in the array.
        /// </summary>
        public int LaunchDebugTargets(uint cTargets, IntPtr rgDebugTargetInfo)
        {
            // Mono's PtrToStructure cannot convert the BSTR fields, so they are read one by one.
            var info = new VsDebugTargetInfo
            {
                grfLaunch = (uint)Marshal.ReadInt32(rgDebugTargetInfo, Offset("grfLaunch")),
                bstrExe = Bstr(rgDebugTargetInfo, "bstrExe"),
                bstrArg = Bstr(rgDebugTargetInfo, "bstrArg"),
                bstrCurDir = Bstr(rgDebugTargetInfo, "bstrCurDir"),
                bstrOptions = Bstr(rgDebugTargetInfo, "bstrOptions"),
                bstrPortName = Bstr(rgDebugTargetInfo, "bstrPortName"),
                bstrRemoteMachine = Bstr(rgDebugTargetInfo, "bstrRemoteMachine"),
                clsidCustom = (Guid)Marshal.PtrToStructure(rgDebugTargetInfo + Offset("clsidCustom"), typeof(Guid)),
                clsidPortSupplier = (Guid)Marshal.PtrToStructure(rgDebugTargetInfo + Offset("clsidPortSupplier"), typeof(Guid)),
            };
            Console.WriteLine("[vs] LaunchDebugTargets exe={0} args={1} dir={2} port={3} engine={4} portsupplier={5}",
                info.bstrExe, info.bstrArg, info.bstrCurDir, info.bstrPortName, info.clsidCustom, info.clsidPortSupplier);
            Console.WriteLine("[vs]   options=" + info.bstrOptions);
            // When Launch is unset nothing is started, yet S_OK is still returned, unlike Visual
            // Studio, which starts the target under its debugger.
            return Launch == null ? VSConstants.S_OK : Launch(info);
        }

        private static int Offset(string field)
        {
            return (int)Marshal.OffsetOf(typeof(VsDebugTargetInfo), field);
        }

        private static string Bstr(IntPtr info, string field)
        {
            return Marshal.PtrToStringBSTR(Marshal.ReadIntPtr(info, Offset(field)));
        }

        public int GetMode(DBGMODE[] pdbgmode) { return VSConstants.E_NOTIMPL; }
        public int AdviseDebuggerEvents(IVsDebuggerEvents pSink, out uint pdwCookie) { pdwCookie = default; return VSConstants.E_NOTIMPL; }
        public int UnadviseDebuggerEvents(uint dwCookie) { return VSConstants.E_NOTIMPL; }
        public int GetDataTipValue(Microsoft.VisualStudio.TextManager.Interop.IVsTextLines pTextBuf, Microsoft.VisualStudio.TextManager.Interop.TextSpan[] pTS, string pszExpression, out string pbstrValue) { pbstrValue = default; return VSConstants.E_NOTIMPL; }
        public int QueryStatusForTextPos(VsTextPos[] pTextPos, ref System.Guid pguidCmdGroup, uint cCmds, Microsoft.VisualStudio.OLE.Interop.OLECMD[] prgCmds, System.IntPtr pCmdText) { return VSConstants.E_NOTIMPL; }
        public int ExecCmdForTextPos(VsTextPos[] pTextPos, ref System.Guid pguidCmdGroup, uint nCmdID, uint nCmdexecopt, System.IntPtr pvaIn, System.IntPtr pvaOut) { return VSConstants.E_NOTIMPL; }
        public int AdviseDebugEventCallback(object punkDebuggerEvents) { return VSConstants.E_NOTIMPL; }
        public int UnadviseDebugEventCallback(object punkDebuggerEvents) { return VSConstants.E_NOTIMPL; }
        public int InsertBreakpointByName(ref System.Guid guidLanguage, string pszCodeLocationText) { return VSConstants.E_NOTIMPL; }
        public int RemoveBreakpointsByName(ref System.Guid guidLanguage, string pszCodeLocationText) { return VSConstants.E_NOTIMPL; }
        public int ToggleBreakpointByName(ref System.Guid guidLanguage, string pszCodeLocationText) { return VSConstants.E_NOTIMPL; }
        public int IsBreakpointOnName(ref System.Guid guidLanguage, string pszCodeLocationText, out int pfIsBreakpoint) { pfIsBreakpoint = default; return VSConstants.E_NOTIMPL; }
        public int ParseFileRedirection(string pszArgs, out string pbstrArgsProcessed, out System.IntPtr phStdInput, out System.IntPtr phStdOutput, out System.IntPtr phStdError) { pbstrArgsProcessed = default; phStdInput = default; phStdOutput = default; phStdError = default; return VSConstants.E_NOTIMPL; }
        public int GetENCUpdate(out object ppUpdate) { ppUpdate = default; return VSConstants.E_NOTIMPL; }
        public int AllowEditsWhileDebugging(ref System.Guid guidLanguageService) { return VSConstants.E_NOTIMPL; }
    }
}
