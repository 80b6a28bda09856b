/*
 * Loads the package into VisualStudio.Host services and checks it end to end: solution targets,
 * project opening, connection pooling, console input and output, debugger launch options and the
 * target edit panel. IClassFixture builds one LoadedPackage and shares it across every test in
 * PackageTests, so tests that change the pool or the targets collection undo their changes.
 * Projects are written from the packaged template into the solution folder and opened through the
 * registered factory; Launch then drives a configuration's DebugLaunch.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml.Serialization;
using GalveVio.CommunicationCenter;
using GalveVio.VSBridgePackage;
using GalveVio.VSBridgePackage.Common;
using GalveVio.VSBridgePackage.CommunicationCenter;
using GalveVio.VSBridgePackage.PropertyEditors.UI;
using GalveVio.VSBridgePackage.ToolWindows.ConsoleWindow;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Package;
using Microsoft.VisualStudio.Package.Automation;
using Microsoft.VisualStudio.Shell.Interop;
using VisualStudio.Host;
using Xunit;

namespace GalveVio.Tests
{
    /// <summary>
    /// The package loaded by the Visual Studio stand-in's services, with a solution open whose
    /// targets file holds the test account.
    /// </summary>
    public class LoadedPackage
    {
        public readonly Services Services = new Services();
        public readonly Solution Solution = new Solution();
        public readonly ProjectTypes ProjectTypes = new ProjectTypes();
        public readonly VisualStudio.Host.Debugger Debugger = new VisualStudio.Host.Debugger();
        public readonly GlueProjectPackage Package = new GlueProjectPackage();
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "sln-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The key in user@host form, matching the pool's group keys and the targets file entry.
        /// </summary>
        public readonly string Key = Target.User + "@" + Target.Host;

        public LoadedPackage()
        {
            Services.Add(Solution, typeof(SVsSolution), typeof(IVsSolution));
            Services.Add(ProjectTypes, typeof(SVsRegisterProjectTypes));
            Services.Add(Debugger, typeof(SVsShellDebugger));
            Directory.CreateDirectory(Folder);
            var writer = new StringWriter();
            // Serializes a one-element TargetSettings array for the test account and encrypts it
            // as targets.eosl, the file the settings collection reads from the solution folder.
            new XmlSerializer(typeof(TargetSettings[])).Serialize(writer, new[] { new TargetSettings(Key, Target.Password, 30) });
            EncDec.EncryptTextToFile(Path.Combine(Folder, "targets.eosl"), writer.ToString(), "ENCRYPTION_KEY_PLACEHOLDER");
            ((IVsPackage)Package).SetSite(Services);
            // The folder is set before the opened event is raised so the listener finds
            // targets.eosl there. Single also checks that SetSite registered exactly one listener.
            Solution.Directory = Folder;
            Solution.Listeners.Single().OnAfterOpenSolution(null, 0);
        }

        /// <summary>Writes a project file from the package's template and opens it through the registered factory.</summary>
        public GlueProjectNode Open(string command, string args, string workingDir)
        {
            string template = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "RemoteProject.vsbproj"));
            // The project's password field gets a wrong value while the targets file holds the
            // real one. The extra ItemGroup adds a C file and a C# file of subtype Form, which the
            // designer test opens.
            string text = template.Replace("$WizardRemoteTarget$", Key).Replace("$WizardTargetPWD$", "not-the-password")
                .Replace("$Command$", command).Replace("$CommandArgs$", args).Replace("$WorkingDir$", workingDir)
                .Replace("$WindowsSrcDir$", @"Z:\src").Replace("$UnixSrcDir$", workingDir)
                .Replace("</Project>", "<ItemGroup><Compile Include=\"main.c\" /><Compile Include=\"Panel.cs\"><SubType>Form</SubType></Compile></ItemGroup></Project>");
            // A fresh GUID per file lets several projects open in the same folder.
            string file = Path.Combine(Folder, "app" + Guid.NewGuid().ToString("N") + ".vsbproj");
            File.WriteAllText(file, text);
            Guid iid = VSConstants.IID_IUnknown;
            IntPtr project;
            int canceled;
            // CPF_OPENFILE opens the file just written. The factory returns an IUnknown pointer,
            // which is turned back into the managed project node.
            Assert.Equal(VSConstants.S_OK, ProjectTypes.Factories[new Guid(GuidList.guidGlueProjectFactoryGuid)]
                .CreateProject(file, Folder, "app", (uint)__VSCREATEPROJFLAGS.CPF_OPENFILE, ref iid, out project, out canceled));
            return (GlueProjectNode)Marshal.GetObjectForIUnknown(project);
        }

        /// <summary>
        /// Fetches the project's first configuration through its provider and calls DebugLaunch on
        /// it, returning that call's HRESULT.
        /// </summary>
        public static int Launch(ProjectNode project, uint flags)
        {
            IVsCfgProvider provider;
            ((IVsGetCfgProvider)project).GetCfgProvider(out provider);
            var configs = new IVsCfg[1];
            provider.GetCfgs(1, configs, new uint[1], null);
            return ((IVsDebuggableProjectCfg)configs[0]).DebugLaunch(flags);
        }
    }

    public class PackageTests : IClassFixture<LoadedPackage>
    {
        private readonly LoadedPackage _vs;
        private readonly TargetsPool _pool = TargetsPool.GetInstance();

        public PackageTests(LoadedPackage vs)
        {
            _vs = vs;
        }

        [Fact]
        public void LoadRegistersTheFactoryAndListensToTheSolution()
        {
            Assert.IsType<GlueProjectFactory>(_vs.ProjectTypes.Factories[new Guid(GuidList.guidGlueProjectFactoryGuid)]);
            Assert.IsType<CommunicationSolutionListener>(_vs.Solution.Listeners.Single());
            Assert.NotNull(ProjectInfoProvider.GetInstance());
        }

        [Fact]
        public void OpeningTheSolutionLoadsItsTargets()
        {
            TargetSettings target;
            Assert.True(TargetSettingsCollection.Instance.TryGetValue(_vs.Key, out target));
            Assert.Equal(Target.Password, target.Password);
            // A missing key returns false but still hands out the shared Empty instance.
            Assert.False(TargetSettingsCollection.Instance.TryGetValue(TargetSettings.Empty.ToString(), out target));
            Assert.Same(TargetSettings.Empty, target);
            // The key already exists, so Add rejects it.
            Assert.Throws<ArgumentException>(() => TargetSettingsCollection.Instance.Add(new TargetSettings(_vs.Key, "x", 30)));
        }

        [Fact]
        public void AnEmptyFolderLoadsNothingAndADamagedFileIsKept()
        {
            // The test clears this private static flag before each SolutionDir assignment so that
            // the assignment loads the folder's file.
            var loaded = typeof(TargetSettingsCollection).GetField("_isInitialized", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);
            string damaged = Path.Combine(Path.GetTempPath(), "sln-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(damaged);
            File.WriteAllBytes(Path.Combine(damaged, "targets.eosl"), new byte[] { 1, 2, 3 });
            try
            {
                loaded.SetValue(null, false);
                // An empty folder path throws. A folder whose targets.eosl cannot be decrypted
                // yields an empty collection, and its bytes are kept as targets.eosl.bak.
                Assert.ThrowsAny<Exception>(() => TargetSettingsCollection.SolutionDir = "");
                TargetSettingsCollection.SolutionDir = damaged;
                Assert.Equal(0, TargetSettingsCollection.Instance.Count);
                Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(Path.Combine(damaged, "targets.eosl.bak")));
            }
            finally
            {
                // Restores the fixture's folder so later tests see the test account again.
                loaded.SetValue(null, false);
                TargetSettingsCollection.SolutionDir = _vs.Folder;
            }
        }

        [Fact]
        public void ProjectPoolsItsTargetWhileOpen()
        {
            // Empties the pool for this key so the count awaited below comes only from opening the
            // project.
            _pool.RemoveTarget(Target.Host, Target.User);
            GlueProjectNode project = _vs.Open("true", "", "/tmp");
            Assert.IsType<OAGlueProject>(project.GetAutomationObject());
            var form = (OAFileItem)project.Files.Single(f => f.Url.EndsWith("Panel.cs")).GetAutomationObject();
            Assert.IsType<OAGlueFileItem>(form);
            string opened = null;
            OAFileItem.Opening += (file, view) => opened = view;
            // Opening a Form-subtype file in the primary view opens the designer view instead.
            form.Open(EnvDTE.Constants.vsViewKindPrimary);
            Assert.Equal(EnvDTE.Constants.vsViewKindDesigner, opened);

            Wait.Until(() => _pool.GetAvalability(Target.Host, Target.User) == CommunicationSettings.NumberOfConnectionsPerTarget);
            project.Close();
            // Closing the project removes its target's shells from the pool.
            Assert.Equal(0, _pool.GetAvalability(Target.Host, Target.User));
        }

        [Fact]
        public void RunShowsTheOutputAndPassesTypedInput()
        {
            var shell = new DORRATECSshShell(Target.Host, Target.User, Target.Password);
            Assert.True(shell.Connect());
            // The folder name contains a space, which is why every use below is single-quoted.
            string dir = "/home/" + Target.User + "/run " + Guid.NewGuid().ToString("N");
            string response;
            // printf '%s\n' writes each quoted argument as one line of main.c. The program prints
            // its first argument and flushes, then echoes one line read from stdin, so output and
            // typed input can be checked separately. The reply doubles as the failure message.
            Assert.True(BribeVio.BashShellUtill.SendCommand(shell, "mkdir -p '" + dir + "' && cd '" + dir + "' && printf '%s\\n' '#include <stdio.h>' " +
                "'int main(int c, char **v) { char s[64]; printf(\"hi %s\\n\", v[1]); fflush(stdout); " +
                "if (fgets(s, 64, stdin)) printf(\"got %s\", s); return 0; }' > main.c && gcc -o app main.c", out response), response);
            shell.Close();

            GlueProjectNode project = _vs.Open("./app", "there", dir);
            // Launches only after at least two pooled shells are ready.
            Wait.Until(() => _pool.GetAvalability(Target.Host, Target.User) >= 2);
            Assert.Equal(VSConstants.S_OK, LoadedPackage.Launch(project, (uint)__VSDBGLAUNCHFLAGS.DBGLAUNCH_NoDebug));
            // Console 0 is the id that the launch options carry as consoleid=0.
            var console = (ConsoleWindowControl)DORRATECConsoleWindowProvider.Instance.getConsoleWindow(0);
            Wait.Until(() => console.OutputText.Contains("hi there"));
            // The typed line reaches the program's stdin, and the program prints it back after
            // "got ".
            console.TypeLine("Ada");
            Wait.Until(() => console.OutputText.Contains("got Ada"));
            project.Close();
        }

        [Fact]
        public void OpenProjectHoldsTheMappingAndDebugLaunchHandsTheOptions()
        {
            GlueProjectNode project = _vs.Open("/home/prog", "-v", "/home/src");
            ProjectDebugInformation mapping;
            Assert.True(ProjectInfoProvider.GetInstance().GetProjectProperties("/home/prog", out mapping));
            Assert.Equal("/home/src", mapping.UnixNetworkDrive);
            VsDebugTargetInfo launched = new VsDebugTargetInfo();
            // Replaces the debugger's launch with a capture, so the target info handed to it can
            // be checked.
            _vs.Debugger.Launch = info => { launched = info; return VSConstants.S_OK; };
            Assert.Equal(VSConstants.S_OK, LoadedPackage.Launch(project, 0));
            Assert.Equal("/home/prog", launched.bstrExe);
            Assert.Equal(new Guid(GuidList.Engine), launched.clsidCustom);
            Assert.Equal(_vs.Key, launched.bstrPortName);
            // The options join user and host from the target, dospath from the template's Windows
            // source folder, unixpath from the working directory, the program path, and the
            // console id.
            Assert.Equal("user=" + Target.User + ";host=" + Target.Host + @";dospath=Z:\src;unixpath=/home/src;programname=/home/prog;consoleid=0", launched.bstrOptions);
            project.Close();
            Assert.False(ProjectInfoProvider.GetInstance().GetProjectProperties("/home/prog", out mapping));
        }

        [Fact]
        public void EditPanelSavesNewTargetsAndRefusesDuplicates()
        {
            var edit = new TargetSettingsEdit();
            edit.Target = new TargetSettings();
            var save = SettingsTests.Field<Button>(edit, "_btnSave");
            SettingsTests.Field<TextBox>(edit, "_txtHostName").Text = Target.Host;
            SettingsTests.Field<TextBox>(edit, "_txtUserName").Text = Target.User;
            // Save stays disabled until a password is typed.
            Assert.False(save.Enabled);
            SettingsTests.Field<TextBox>(edit, "_txtPassword").Text = "pw";
            Assert.True(save.Enabled);

            // A Windows Forms timer ticks inside the message loop that a modal message box runs.
            // Each tick closes every open box and counts it, so PerformClick can return.
            var closer = new Timer { Interval = 300 };
            int refused = 0;
            closer.Tick += (s, e) => { foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name.Contains("MessageBox")).ToList()) { refused++; f.Close(); } };
            closer.Start();
            save.PerformClick();
            // Host and user match the fixture's existing target, so the save is refused with one
            // message box.
            Assert.Equal(1, refused);

            SettingsTests.Field<TextBox>(edit, "_txtUserName").Text = "other";
            SettingsTests.Field<TextBox>(edit, "_txtTimeOut").Text = "";
            Assert.Null(edit.GetTempTarget());
            save.PerformClick();
            closer.Stop();
            // With a blank timeout there is no temporary target, and this click shows two more
            // boxes, taking the count from 1 to 3. Nothing is added, and the bound target keeps
            // its empty user name.
            Assert.Equal(3, refused);
            Assert.False(TargetSettingsCollection.Instance.ContainsKey("other@" + Target.Host));
            Assert.Equal("", edit.Target.UserName);

            SettingsTests.Field<TextBox>(edit, "_txtTimeOut").Text = "30";
            save.PerformClick();
            Assert.True(TargetSettingsCollection.Instance.ContainsKey("other@" + Target.Host));
            // The saved file holds both the new target and the fixture's, so saving writes the
            // whole collection.
            string saved = EncDec.DecryptTextFromFile(Path.Combine(_vs.Folder, "targets.eosl"), "ENCRYPTION_KEY_PLACEHOLDER");
            Assert.Contains("<UserName>other</UserName>", saved);
            Assert.Contains("<UserName>" + Target.User + "</UserName>", saved);
            // Removes the new target and saves again so the file holds only the test account for
            // later tests.
            TargetSettingsCollection.Instance.Remove("other@" + Target.Host);
            TargetSettingsCollection.Instance.Save();
        }
    }
}
