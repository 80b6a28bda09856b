/*
 * An automation file item whose code model is looked up lazily through the node's service
 * provider, and which opens form files in the designer view instead of the primary view.
 */
using System;
using System.Runtime.InteropServices;
using EnvDTE80;
using EnvDTE;
using Microsoft.VisualStudio.Package;
using VSLangProj;
using Microsoft.VisualStudio.Package.Automation;
using Microsoft.VisualStudio.Designer.Interfaces;
using Microsoft.VisualStudio.Shell;
using Microsoft.VisualStudio.Shell.Interop;
using Marshal = System.Runtime.InteropServices.Marshal;
using OleInterop = Microsoft.VisualStudio.OLE.Interop;

namespace GalveVio.VSBridgePackage
{
    [ComVisible(true), Guid("CCD70EB5-E3FE-454f-AD14-C945E9F04250")]
    public class OAGlueFileItem : OAFileItem
    {
        /// <summary>
        /// Cache checked first by the FileCodeModel getter, so a set value is returned without
        /// asking for any service.
        /// </summary>
        FileCodeModel codeModel;

        public OAGlueFileItem(OAProject project, FileNode node)
            : base(project, node)
        {

        }

        public override FileCodeModel FileCodeModel
        {
            get
            {
                if (this.codeModel != null)
                    return this.codeModel;

                // Without a node or its OLE service provider there is no site to ask for services,
                // so the getter gives up with null.
                if (this.Node == null || this.Node.OleServiceProvider == null)
                    return null;

                ServiceProvider site = new ServiceProvider(this.Node.OleServiceProvider);
                // If the service is missing or does not implement IVSMDCodeDomProvider, the
                // as-cast yields null and the next check returns null.
                IVSMDCodeDomProvider codeDomProvider = site.GetService(typeof(SVSMDCodeDomProvider)) as IVSMDCodeDomProvider;

                if (codeDomProvider == null)
                    return null;

                object provider = codeDomProvider.CodeDomProvider;
                return this.codeModel;
            }
        }

        public override Window Open(string viewKind)
        {
            // string.Compare here is case-sensitive and uses the current culture; only an exact
            // match of the primary view kind gets redirected.
            if (string.Compare(viewKind, EnvDTE.Constants.vsViewKindPrimary) == 0)
            {

                // This cast needs Node to be a GlueFileNode, or it throws InvalidCastException;
                // non-form files fall through to the requested view.
                if (((GlueFileNode)this.Node).IsFormSubType)
                {
                    return base.Open(EnvDTE.Constants.vsViewKindDesigner);
                }
            }

            return base.Open(viewKind);
        }

    }
}
