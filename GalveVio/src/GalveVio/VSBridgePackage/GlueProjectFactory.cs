using System.Runtime.InteropServices;
using Microsoft.Build.BuildEngine;
using Microsoft.VisualStudio.Package;
using Microsoft.VisualStudio.Shell.Interop;
using Microsoft.VisualStudio.OLE.Interop;
using ErrorHandler = Microsoft.VisualStudio.ErrorHandler;
using IServiceProvider = System.IServiceProvider;
using IOleServiceProvider = Microsoft.VisualStudio.OLE.Interop.IServiceProvider;

namespace GalveVio.VSBridgePackage
{
	/// <summary>
    /// GlueProject factory.
	/// </summary>
	[Guid(GuidList.guidGlueProjectFactoryGuid)]
	public class GlueProjectFactory : ProjectFactory
	{
        /// <summary>
        /// The Guid attribute ties this factory to GuidList.guidGlueProjectFactoryGuid, so editing
        /// that constant changes the project type's identity.
        /// </summary>
        public GlueProjectFactory(GlueProjectPackage package)
			: base(package)
            {
            }

        #region overridden methods
        /// <summary>
        /// This is were we overidde the base methods to create the Glue project.
        /// </summary>
        protected override ProjectNode CreateProject()
        {
            // Package is cast with as, so a package of any other type reaches the project as null.
            GlueProjectNode project = new GlueProjectNode(Package as GlueProjectPackage);

            // HACK: as of 06/05/08, VisualStudio has a bug where calling GetService on the
            // Service Container passed to the ProjectFactory will fail for the first
            // unnamed method it attempts to resolve.  Workaround currently is to call
            // GetService directly on the Package itself.
            project.SetSite((IOleServiceProvider)((IServiceProvider)Package).GetService(typeof(IOleServiceProvider)));

            // The project is returned already sited, so later service lookups go through the
            // package's provider.
            return project;
        }

        #endregion
    }
}
