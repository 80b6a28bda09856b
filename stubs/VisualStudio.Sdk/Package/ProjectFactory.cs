// Stand-in for Microsoft.VisualStudio.Package.ProjectFactory (Visual Studio's project system, not
// served): creates the project node and loads the project file into it.
using System;
using System.Runtime.InteropServices;
using Microsoft.VisualStudio.Shell.Interop;

namespace Microsoft.VisualStudio.Package
{
    public abstract class ProjectFactory : IVsProjectFactory
    {
        protected ProjectFactory(ProjectPackage package)
        {
            Package = package;
        }

        protected ProjectPackage Package { get; private set; }

        protected abstract ProjectNode CreateProject();

        public int CanCreateProject(string pszFilename, uint grfCreateFlags, out int pfCanCreate)
        {
            pfCanCreate = 1;
            return VSConstants.S_OK;
        }

        public int CreateProject(string pszFilename, string pszLocation, string pszName, uint grfCreateFlags, ref Guid iidProject, out IntPtr ppvProject, out int pfCanceled)
        {
            ProjectNode node = CreateProject();
            node.Load(pszFilename, pszLocation, pszName, grfCreateFlags);
            ppvProject = Marshal.GetIUnknownForObject(node);
            pfCanceled = 0;
            return VSConstants.S_OK;
        }

        /// <summary>
        /// The site is dropped in this stub, unlike the project system's factory, which keeps it
        /// for the projects it creates.
        /// </summary>
        public int SetSite(Microsoft.VisualStudio.OLE.Interop.IServiceProvider psp)
        {
            return VSConstants.S_OK;
        }

        public int Close()
        {
            return VSConstants.S_OK;
        }
    }
}
