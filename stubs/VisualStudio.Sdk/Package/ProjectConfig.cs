// Stand-in for Microsoft.VisualStudio.Package.ProjectConfig (Visual Studio's project system, not
// served): a configuration that Visual Studio launches through IVsDebuggableProjectCfg.
using Microsoft.VisualStudio.Shell.Interop;

namespace Microsoft.VisualStudio.Package
{
    public class ProjectConfig : IVsDebuggableProjectCfg
    {
        public ProjectConfig(ProjectNode project, string configuration)
        {
            ProjectMgr = project;
            ConfigName = configuration;
        }

        public ProjectNode ProjectMgr { get; private set; }
        public string ConfigName { get; private set; }

        public virtual int DebugLaunch(uint grfLaunch)
        {
            // Launching fails with E_NOTIMPL in this stub unless a subclass overrides it, unlike
            // the project system's ProjectConfig, which starts the project's program under the
            // debugger.
            return VSConstants.E_NOTIMPL;
        }

        public virtual int QueryDebugLaunch(uint grfLaunch, out int pfCanLaunch)
        {
            pfCanLaunch = 1;
            return VSConstants.S_OK;
        }

        public int get_DisplayName(out string pbstrDisplayName)
        {
            pbstrDisplayName = ConfigName;
            return VSConstants.S_OK;
        }

        public int get_IsDebugOnly(out int pfIsDebugOnly) { pfIsDebugOnly = default; return VSConstants.E_NOTIMPL; }
        public int get_IsReleaseOnly(out int pfIsReleaseOnly) { pfIsReleaseOnly = default; return VSConstants.E_NOTIMPL; }
        public int EnumOutputs(out IVsEnumOutputs ppIVsEnumOutputs) { ppIVsEnumOutputs = default; return VSConstants.E_NOTIMPL; }
        public int OpenOutput(string szOutputCanonicalName, out IVsOutput ppIVsOutput) { ppIVsOutput = default; return VSConstants.E_NOTIMPL; }
        public int get_ProjectCfgProvider(out IVsProjectCfgProvider ppIVsProjectCfgProvider) { ppIVsProjectCfgProvider = default; return VSConstants.E_NOTIMPL; }
        public int get_BuildableProjectCfg(out IVsBuildableProjectCfg ppIVsBuildableProjectCfg) { ppIVsBuildableProjectCfg = default; return VSConstants.E_NOTIMPL; }
        public int get_CanonicalName(out string pbstrCanonicalName) { pbstrCanonicalName = default; return VSConstants.E_NOTIMPL; }
        public int get_Platform(out System.Guid pguidPlatform) { pguidPlatform = default; return VSConstants.E_NOTIMPL; }
        public int get_IsPackaged(out int pfIsPackaged) { pfIsPackaged = default; return VSConstants.E_NOTIMPL; }
        public int get_IsSpecifyingOutputSupported(out int pfIsSpecifyingOutputSupported) { pfIsSpecifyingOutputSupported = default; return VSConstants.E_NOTIMPL; }
        public int get_TargetCodePage(out uint puiTargetCodePage) { puiTargetCodePage = default; return VSConstants.E_NOTIMPL; }
        public int get_UpdateSequenceNumber(Microsoft.VisualStudio.OLE.Interop.ULARGE_INTEGER[] puliUSN) { return VSConstants.E_NOTIMPL; }
        public int get_RootURL(out string pbstrRootURL) { pbstrRootURL = default; return VSConstants.E_NOTIMPL; }
    }
}
