// Stand-in for Microsoft.VisualStudio.Package.FileNode (Visual Studio's project system, not served).
using Microsoft.VisualStudio.Package.Automation;
using IOleServiceProvider = Microsoft.VisualStudio.OLE.Interop.IServiceProvider;

namespace Microsoft.VisualStudio.Package
{
    /// <summary>
    /// Url joins the project folder with the element's Include metadata, and services and
    /// automation come from the owning project.
    /// </summary>
    public class FileNode
    {
        public FileNode(ProjectNode root, ProjectElement element)
        {
            ProjectMgr = root;
            ItemNode = element;
        }

        public ProjectNode ProjectMgr { get; private set; }
        public ProjectElement ItemNode { get; private set; }

        public string Url
        {
            get { return System.IO.Path.Combine(ProjectMgr.ProjectFolder, ItemNode.GetMetadata("Include")); }
        }

        /// <summary>The services of the file's site, which is the project's.</summary>
        public IOleServiceProvider OleServiceProvider
        {
            get { return ProjectMgr.Site; }
        }

        public virtual object GetAutomationObject()
        {
            return new OAFileItem(ProjectMgr.GetAutomationObject() as OAProject, this);
        }
    }
}
