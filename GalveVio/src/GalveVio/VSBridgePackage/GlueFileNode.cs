/*
 * A project file node that reports whether its item's SubType metadata is exactly "Form". It
 * exposes itself to automation as an OAGlueFileItem tied to the project's automation object.
 */
using Microsoft.VisualStudio.Package;
using Microsoft.VisualStudio.Package.Automation;

namespace GalveVio.VSBridgePackage
{
    public class GlueFileNode : FileNode
    {
        public GlueFileNode(GlueProjectNode root, ProjectElement element)
            : base(root, element)
        {
        }

        /// <summary>
        /// A form file, whose primary view is its designer.
        /// </summary>
        public bool IsFormSubType
        {
            get { return ItemNode.GetMetadata("SubType") == "Form"; }
        }

        public override object GetAutomationObject()
        {
            return new OAGlueFileItem((OAProject)ProjectMgr.GetAutomationObject(), this);
        }
    }
}
