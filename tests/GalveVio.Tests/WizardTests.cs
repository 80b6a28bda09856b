/*
 * Drives the project wizard form through reflection and a WinForms timer to check its step
 * navigation and the template replacements it writes. RunStarted does not return while the form is
 * open, so each test starts a WhileShown timer first. Its ticks close message boxes and act once
 * on the visible form, and the test stops the timer after RunStarted returns. Private fields,
 * SetStep and LinkClicked are reached by name, so renaming those members breaks these tests.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.VisualStudio.TemplateWizard;
using VSBridgeProjectWizard;
using Xunit;

namespace GalveVio.Tests
{
    public class WizardTests
    {
        /// <summary>
        /// Delegates to the reflection helper in SettingsTests, so both test classes read private
        /// fields the same way.
        /// </summary>
        private static T Field<T>(object owner, string name)
        {
            return SettingsTests.Field<T>(owner, name);
        }

        /// <summary>
        /// Calls the private SetStep directly, skipping the buttons, so that validation and
        /// wrap-around can be checked one move at a time.
        /// </summary>
        private static void SetStep(UserInputForm form, int step)
        {
            typeof(UserInputForm).GetMethod("SetStep", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { step });
        }

        private static int Step(UserInputForm form)
        {
            return Field<int>(form, "_currentStep");
        }

        /// <summary>Does something with the wizard while it is shown modally, and counts the message boxes it closed.</summary>
        private static Timer WhileShown(Action<UserInputForm> act, List<string> messages = null)
        {
            // A System.Windows.Forms timer ticks on the UI thread from the running message loop,
            // which is what lets it act while a modal form blocks the test.
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                // Message boxes are matched by type name, and ToList copies them first because
                // closing a form changes OpenForms during the loop.
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name.Contains("MessageBox")).ToList())
                {
                    // The first control text longer than ten characters is taken as the message
                    // body. It is null when no control has such a text.
                    messages?.Add(box.Controls.Cast<Control>().Select(c => c.Text).FirstOrDefault(t => t.Length > 10));
                    box.Close();
                }
                UserInputForm form = Application.OpenForms.OfType<UserInputForm>().FirstOrDefault(f => f.Visible);
                if (form != null && act != null)
                {
                    // act is cleared before it runs, so later ticks never run it a second time
                    // while the form stays open.
                    var once = act;
                    act = null;
                    once(form);
                }
            };
            timer.Start();
            return timer;
        }

        [Fact]
        public void FinishFillsEveryReplacementFromThePanels()
        {
            var replacements = new Dictionary<string, string> { { "$destinationdirectory$", @"C:\work\app" } };
            Timer timer = WhileShown(form =>
            {
                var remote = Field<RemoteSettingsPanel>(form, "_remoteSettingPanel");
                Field<TextBox>(remote, "_txtHost").Text = "box1";
                Field<TextBox>(remote, "_txtUserName").Text = "dev";
                Field<TextBox>(remote, "_txtPassword").Text = "pw";
                var application = Field<ApplicationPanel>(form, "_applicationPanel");
                Field<TextBox>(application, "_txtUnixSrcDir").Text = "/home/dev/app";
                form.ShareMode = "SyncProject";
                var build = Field<BuildSettingsPanel>(form, "_buildSettingsPanel");
                form.BuildDir = "/home/dev/app";
                Field<TextBox>(build, "_txtBuildRule").Text = "make";
                Field<TextBox>(build, "_txtRebuildRule").Text = "make -B";
                Field<TextBox>(build, "_txtCleanRule").Text = "make clean";
                Field<TextBox>(build, "_txtCompileCommand").Text = "gcc -c";
                Field<TextBox>(build, "_txtLinkCommand").Text = "gcc";
                form.OutputPath = "/home/dev/app/bin";
                Field<TextBox>(build, "_txtOutputFile").Text = "app";
                form.Command = "./app";
                Field<TextBox>(Field<DebuggingPanel>(form, "_debugPanel"), "_txtCommandArgs").Text = "-v";
                form.WorkingDir = "/home/dev/app";
                // Jumping to the last step enables Finish, as the navigation test shows, so the
                // click completes the wizard.
                SetStep(form, 4);
                Field<Button>(form, "_btnFinish").PerformClick();
            });
            new RemoteBuildWizard().RunStarted(null, replacements, WizardRunKind.AsNewProject, null);
            timer.Stop();
            // The expected user and host are joined as "dev@box1", and $WindowsSrcDir$ takes the
            // destination directory. $TargetType$ and $DebugMode$ match the values the cancel test
            // also sees.
            var expected = new Dictionary<string, string>
            {
                { "$destinationdirectory$", @"C:\work\app" }, { "$BuildType$", "MakeFile" }, { "$BuildDir$", "/home/dev/app" },
                { "$UnixSrcDir$", "/home/dev/app" }, { "$ShareMode$", "SyncProject" }, { "$BuildCmd$", "make" },
                { "$RebuildCmd$", "make -B" }, { "$CleanCmd$", "make clean" }, { "$CompileCmd$", "gcc -c" },
                { "$OutputPath$", "/home/dev/app/bin" }, { "$OutputFile$", "app" }, { "$LinkCmd$", "gcc" },
                { "$WizardRemoteTarget$", "dev@box1" }, { "$WizardTargetPWD$", "pw" }, { "$TargetType$", "Remote" },
                { "$Command$", "./app" }, { "$CommandArgs$", "-v" }, { "$WorkingDir$", "/home/dev/app" },
                { "$DebugMode$", "RemoteGDB" }, { "$WindowsSrcDir$", @"C:\work\app" }
            };
            // Sorting both sides by key compares the contents regardless of insertion order and
            // also fails on any extra or missing key.
            Assert.Equal(expected.OrderBy(p => p.Key), replacements.OrderBy(p => p.Key));
        }

        [Fact]
        public void CancelFillsTheEmptyDefaults()
        {
            var replacements = new Dictionary<string, string> { { "$destinationdirectory$", "/tmp/app" } };
            Timer timer = WhileShown(form => Field<Button>(form, "_btnCancel").PerformClick());
            new RemoteBuildWizard().RunStarted(null, replacements, WizardRunKind.AsNewProject, null);
            timer.Stop();
            // Even on cancel all 20 keys are present: the destination directory plus 19 added
            // ones. All of them are empty except the two fixed values, including $WindowsSrcDir$.
            Assert.Equal(20, replacements.Count);
            Assert.Equal("Remote", replacements["$TargetType$"]);
            Assert.Equal("RemoteGDB", replacements["$DebugMode$"]);
            Assert.All(replacements.Where(p => p.Key != "$TargetType$" && p.Key != "$DebugMode$" && p.Key != "$destinationdirectory$"), p => Assert.Equal("", p.Value));
        }

        [Fact]
        public void StepsValidateForwardOnlyWrapAndFinishOnTheLast()
        {
            var form = new UserInputForm();
            var messages = new List<string>();
            // The form is never shown in this test, so the timer only closes and records message
            // boxes.
            Timer timer = WhileShown(null, messages);
            Assert.Equal(0, Step(form));
            Assert.False(Field<Button>(form, "_btnPrev").Enabled);
            SetStep(form, 2);
            form.WindowsSrcDir = "";
            // With WindowsSrcDir empty, moving forward from step 2 fails validation, so the step
            // stays 2 and one message is raised. Moving back to 1 afterwards succeeds.
            SetStep(form, 3);
            Assert.Equal(2, Step(form));
            Assert.Single(messages);
            SetStep(form, 1);
            Assert.Equal(1, Step(form));

            SetStep(form, 0);
            // -1 wraps to the last step, 4, and a later 5 wraps back to 0, switching Finish and
            // Next on and off.
            SetStep(form, -1);
            Assert.Equal(4, Step(form));
            Assert.True(Field<Button>(form, "_btnFinish").Enabled);
            Assert.False(Field<Button>(form, "_btnNext").Enabled);
            SetStep(form, 5);
            Assert.Equal(0, Step(form));
            Assert.False(Field<Button>(form, "_btnFinish").Enabled);

            // The build-settings link jumps straight to step 3 and sets the panel title.
            typeof(UserInputForm).GetMethod("LinkClicked", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(form, new object[] { Field<LinkLabel>(form, "_lnkBuildSettings"), EventArgs.Empty });
            Assert.Equal(3, Step(form));
            Assert.Equal("Build Settings", Field<Label>(form, "_lblCurrentPanelName").Text);

            form.ShareMode = "FileSystem";
            Assert.Equal("FileSystem", form.ShareMode);
            form.ShareMode = "SyncProject";
            Assert.Equal("SyncProject", form.ShareMode);
            // An unrecognised share mode leaves the value reading SyncProject.
            form.ShareMode = "Other";
            Assert.Equal("SyncProject", form.ShareMode);

            // BrowseUnixFolder returns the passed path unchanged here and raises the second
            // message box.
            Assert.Equal("/kept", form.BrowseUnixFolder("/kept"));
            Assert.Equal(2, messages.Count);
            timer.Stop();
        }
    }
}
