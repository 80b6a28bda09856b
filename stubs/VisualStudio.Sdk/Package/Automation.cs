// Stand-in for Microsoft.VisualStudio.Package.Automation (Visual Studio's project system, not
// served): the automation objects of a project and of its files.
using System;
using EnvDTE;

namespace Microsoft.VisualStudio.Package.Automation
{
    public class OAProject
    {
        public OAProject(ProjectNode project)
        {
        }

        public virtual CodeModel CodeModel
        {
            get { return null; }
        }
    }

    public class OAFileItem
    {
        /// <summary>Raised with the file and the view kind (an EnvDTE.Constants vsViewKind) that Visual Studio opens.</summary>
        public static event Action<string, string> Opening;

        public OAFileItem(OAProject project, FileNode node)
        {
            Node = node;
        }

        public FileNode Node { get; private set; }

        public virtual FileCodeModel FileCodeModel
        {
            get { return null; }
        }

        public virtual Window Open(string viewKind)
        {
            Opening?.Invoke(Node.Url, viewKind);
            return null;
        }
    }
}
