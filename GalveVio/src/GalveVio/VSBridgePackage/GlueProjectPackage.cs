using System.Runtime.InteropServices;
using Microsoft.VisualStudio.Package;
using Microsoft.VisualStudio.Shell.Interop;
using GalveVio.VSBridgePackage.CommunicationCenter;

namespace GalveVio.VSBridgePackage
{
    /// <summary>
    /// The package Visual Studio loads: it registers the project factory and listens for the
    /// solution to open.
    /// </summary>
    [Guid(GuidList.guidGlueProjectPackagePkgString)]
    public sealed class GlueProjectPackage : ProjectPackage
    {
        private uint _solutionEventsCookie;

        protected override void Initialize()
        {
            base.Initialize();
            new ProjectInfoProvider();
            RegisterProjectFactory(new GlueProjectFactory(this));
            var solution = (IVsSolution)GetService(typeof(SVsSolution));
            solution.AdviseSolutionEvents(new CommunicationSolutionListener(this), out _solutionEventsCookie);
        }
    }
}
