// Stand-in for Microsoft.VisualStudio.Package.ProjectNode (Visual Studio's project system, not
// served): loads an MSBuild project file's properties and items, and hands out its configuration.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Microsoft.VisualStudio.Shell.Interop;
using IOleServiceProvider = Microsoft.VisualStudio.OLE.Interop.IServiceProvider;

namespace Microsoft.VisualStudio.Package
{
    /// <summary>One item of the project file, such as a Compile element.</summary>
    public class ProjectElement
    {
        private readonly XElement _item;

        public ProjectElement(XElement item)
        {
            _item = item;
        }

        public string GetMetadata(string name)
        {
            if (name == "Include")
            {
                return (string)_item.Attribute("Include");
            }
            XElement value = _item.Elements().FirstOrDefault(e => e.Name.LocalName == name);
            return value == null ? string.Empty : value.Value;
        }
    }

    public abstract class ProjectNode : IVsGetCfgProvider
    {
        private readonly Dictionary<string, string> _properties = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private readonly List<FileNode> _files = new List<FileNode>();

        public IOleServiceProvider Site { get; private set; }
        public string FileName { get; private set; }
        public string ProjectFolder { get; private set; }
        public IList<FileNode> Files { get { return _files; } }

        public virtual int SetSite(IOleServiceProvider site)
        {
            Site = site;
            return VSConstants.S_OK;
        }

        public virtual void Load(string fileName, string location, string name, uint flags)
        {
            FileName = Path.GetFullPath(fileName);
            ProjectFolder = Path.GetDirectoryName(FileName);
            // Only literal PropertyGroup and ItemGroup children are read; conditions and imports
            // are not evaluated, unlike the project system, which evaluates the file through
            // MSBuild.
            XDocument project = XDocument.Load(FileName);
            foreach (XElement property in project.Root.Elements().Where(e => e.Name.LocalName == "PropertyGroup").SelectMany(g => g.Elements()))
            {
                _properties[property.Name.LocalName] = property.Value;
            }
            foreach (XElement item in project.Root.Elements().Where(e => e.Name.LocalName == "ItemGroup").SelectMany(g => g.Elements()))
            {
                _files.Add(CreateFileNode(new ProjectElement(item)));
            }
        }

        public virtual string GetProjectProperty(string propertyName)
        {
            string value;
            return _properties.TryGetValue(propertyName, out value) ? value : null;
        }

        public virtual object GetAutomationObject()
        {
            // Null here, unlike the project system's ProjectNode, which gives an OAProject, so the
            // OAFileItem built by FileNode gets a null project.
            return null;
        }

        public virtual FileNode CreateFileNode(ProjectElement item)
        {
            return new FileNode(this, item);
        }

        protected virtual ProjectConfig MakeConfiguration(string activeConfigName)
        {
            return new ProjectConfig(this, activeConfigName);
        }

        public virtual int Close()
        {
            return VSConstants.S_OK;
        }

        public int GetCfgProvider(out IVsCfgProvider ppCfgProvider)
        {
            ppCfgProvider = new ConfigProvider(this);
            return VSConstants.S_OK;
        }

        /// <summary>Gives the project's one configuration, "Debug".</summary>
        private class ConfigProvider : IVsCfgProvider
        {
            private readonly ProjectNode _project;

            public ConfigProvider(ProjectNode project)
            {
                _project = project;
            }

            public int GetCfgs(uint celt, IVsCfg[] a, uint[] pcActual, uint[] prgfFlags)
            {
                if (celt > 0 && a != null)
                {
                    a[0] = _project.MakeConfiguration("Debug");
                }
                if (pcActual != null)
                {
                    pcActual[0] = 1;
                }
                return VSConstants.S_OK;
            }
        }
    }
}
