using Microsoft.VisualStudio.Package;
using GalveVio.VSBridgePackage.CommunicationCenter;

namespace GalveVio.VSBridgePackage
{
    /// <summary>
    /// A remote project: its target (user@host), the command it runs there, and the Windows and
    /// Unix folders of its sources. Its target is pooled, and its drive mapping registered, while it
    /// is open.
    /// </summary>
    public class GlueProjectNode : ProjectNode
    {
        private OAGlueProject _automation;

        public GlueProjectNode(GlueProjectPackage package)
        {
            Package = package;
        }

        public GlueProjectPackage Package { get; private set; }
        public TargetSettings RemoteTarget { get; private set; }
        public string Command { get { return GetProjectProperty("Command"); } }
        public string CommandArgs { get { return GetProjectProperty("CommandArgs"); } }
        public string WorkingDir { get { return GetProjectProperty("WorkingDir"); } }
        public string WindowsSrcDir { get { return GetProjectProperty("WindowsSrcDir"); } }
        public string UnixSrcDir { get { return GetProjectProperty("UnixSrcDir"); } }

        public override void Load(string fileName, string location, string name, uint flags)
        {
            base.Load(fileName, location, name, flags);
            string target = GetProjectProperty("RemoteTarget");
            if (!string.IsNullOrEmpty(target))
            {
                // A target saved in the solution's targets file gives the password.
                TargetSettings stored;
                RemoteTarget = TargetSettingsCollection.IsInitialized && TargetSettingsCollection.Instance.TryGetValue(target, out stored)
                    ? stored : new TargetSettings(target, GetProjectProperty("TargetPassword"), 30);
                TargetSettingsCollection.Instance.AddTargetToTargetsPool(this, RemoteTarget);
            }
            // The engine maps the program's Unix paths through this, for a launch or an attach.
            ProjectInfoProvider provider = ProjectInfoProvider.GetInstance();
            provider.ReleaseProject(Command);
            provider.RegisterProject(Command, new ProjectDebugInformation
            {
                WindowsNetworkDrive = WindowsSrcDir,
                UnixNetworkDrive = UnixSrcDir
            });
        }

        public override object GetAutomationObject()
        {
            return _automation ?? (_automation = new OAGlueProject(this));
        }

        public override FileNode CreateFileNode(ProjectElement item)
        {
            return new GlueFileNode(this, item);
        }

        protected override ProjectConfig MakeConfiguration(string activeConfigName)
        {
            return new GlueProjectConfig(this, activeConfigName);
        }

        public override int Close()
        {
            TargetSettingsCollection.Instance.RemoveProjectTargets(this);
            ProjectInfoProvider.GetInstance().ReleaseProject(Command);
            return base.Close();
        }
    }
}
