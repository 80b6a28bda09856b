// Stand-in for Visual Studio's project-system base classes (Microsoft.VisualStudio.Package), which no
// registry serves: the members the project calls, working against the services Visual Studio hands in.
using System;
using System.Runtime.InteropServices;
using Microsoft.VisualStudio.Shell.Interop;
using IOleServiceProvider = Microsoft.VisualStudio.OLE.Interop.IServiceProvider;

namespace Microsoft.VisualStudio.Package
{
    /// <summary>A package that Visual Studio sites; it offers the site's services and registers project factories.</summary>
    public abstract class ProjectPackage : IVsPackage, IServiceProvider, IOleServiceProvider
    {
        private IOleServiceProvider _site;

        protected virtual void Initialize()
        {
        }

        public int SetSite(IOleServiceProvider psp)
        {
            _site = psp;
            if (psp != null)
            {
                Initialize();
            }
            return VSConstants.S_OK;
        }

        public object GetService(Type serviceType)
        {
            // Only the site is asked here, unlike the package framework's Package, which first
            // answers from services the package has added itself.
            if (serviceType == typeof(IOleServiceProvider))
            {
                return _site;
            }
            return QueryService(_site, serviceType.GUID);
        }

        /// <summary>Asks an OLE service provider for a service and gives back the object.</summary>
        public static object QueryService(IOleServiceProvider site, Guid service)
        {
            Guid unknown = VSConstants.IID_IUnknown;
            IntPtr pointer;
            if (site == null || site.QueryService(ref service, ref unknown, out pointer) != VSConstants.S_OK || pointer == IntPtr.Zero)
            {
                return null;
            }
            return Marshal.GetObjectForIUnknown(pointer);
        }

        protected void RegisterProjectFactory(IVsProjectFactory factory)
        {
            var register = (IVsRegisterProjectTypes)GetService(typeof(SVsRegisterProjectTypes));
            uint cookie;
            ErrorHandler.ThrowOnFailure(register.RegisterProjectType(factory.GetType().GUID, factory, out cookie));
        }

        int IOleServiceProvider.QueryService(ref Guid guidService, ref Guid riid, out IntPtr ppvObject)
        {
            return _site.QueryService(ref guidService, ref riid, out ppvObject);
        }

        /// <summary>
        /// QueryClose and Close fail with E_NOTIMPL in this stub, unlike the package framework's
        /// Package, which reports that it can close and returns S_OK.
        /// </summary>
        public int QueryClose(out int pfCanClose) { pfCanClose = default; return VSConstants.E_NOTIMPL; }
        public int Close() { return VSConstants.E_NOTIMPL; }
        public int GetAutomationObject(string pszPropName, out object ppDisp) { ppDisp = default; return VSConstants.E_NOTIMPL; }
        public int CreateTool(ref System.Guid rguidPersistenceSlot) { return VSConstants.E_NOTIMPL; }
        public int ResetDefaults(uint grfFlags) { return VSConstants.E_NOTIMPL; }
        public int GetPropertyPage(ref System.Guid rguidPage, Microsoft.VisualStudio.Shell.Interop.VSPROPSHEETPAGE[] ppage) { return VSConstants.E_NOTIMPL; }
    }
}
