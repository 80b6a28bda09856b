/*
 * An automation project wrapper for a GlueProjectNode whose code model property is overridden.
 */
using System.Runtime.InteropServices;
using EnvDTE80;
using EnvDTE;
using Microsoft.VisualStudio.Package;
using Microsoft.VisualStudio.Package.Automation;

namespace GalveVio.VSBridgePackage
{
    [ComVisible(true)]
    public class OAGlueProject : OAProject
    {
        public OAGlueProject(GlueProjectNode project)
            : base(project)
        {

        }

        public override CodeModel CodeModel
        {
            get
            {
                // Automation callers asking for the project's code model get null.
                return null;
            }
        }
    }
}
