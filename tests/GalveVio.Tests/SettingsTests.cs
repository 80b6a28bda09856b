/*
 * Unit-level checks on the settings pieces: encrypted file round trips, parsing and change
 * tracking of a target entry, the project debug-mapping registry, and the update notice form.
 * Field reads private controls by reflection so tests can set and read form state; PackageTests
 * uses it too.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Windows.Forms;
using CMD;
using GalveVio.VSBridgePackage;
using GalveVio.VSBridgePackage.Common;
using GalveVio.VSBridgePackage.CommunicationCenter;
using GarriRex.Glue.GlueToVSPackage;
using GarriRex.Glue.GlueToVSPackage.UI;
using Xunit;

namespace GalveVio.Tests
{
    public class SettingsTests
    {
        [Fact]
        public void EncDecRoundTripsAndADamagedFileThrows()
        {
            string file = Path.GetTempFileName();
            EncDec.EncryptTextToFile(file, "<targets/>", "key");
            // The file holds ciphertext, so the plain word does not show up in it.
            Assert.DoesNotContain("targets", File.ReadAllText(file));
            Assert.Equal("<targets/>", EncDec.DecryptTextFromFile(file, "key"));
            // A wrong key and a three-byte file both fail with a CryptographicException rather
            // than returning text.
            Assert.ThrowsAny<CryptographicException>(() => EncDec.DecryptTextFromFile(file, "other key"));
            File.WriteAllBytes(file, new byte[] { 1, 2, 3 });
            Assert.ThrowsAny<CryptographicException>(() => EncDec.DecryptTextFromFile(file, "key"));
        }

        [Fact]
        public void TargetSettingsParseUserAtHostAndTrackChanges()
        {
            // The name splits at "@" into user and host, and ToString joins them back.
            var target = new TargetSettings("builder@box1", "pw", 30);
            Assert.Equal("builder", target.UserName);
            Assert.Equal("box1", target.HostNameOrIP);
            Assert.Equal("builder@box1", target.ToString());
            Assert.False(target.IsDirty);
            // Setting the password marks the entry dirty until ResetDirtyFlag clears it.
            target.Password = "new";
            Assert.True(target.IsDirty);
            target.ResetDirtyFlag();
            Assert.False(target.IsDirty);
            Assert.Equal("(none)", TargetSettings.Empty.ToString());
            // A default entry has an empty user and host, so it prints as a bare "@".
            Assert.Equal("@", new TargetSettings().ToString());
        }

        [Fact]
        public void ProjectInfoProviderRegistersAndReleases()
        {
            // Constructing a provider makes it the one GetInstance returns.
            var provider = new ProjectInfoProvider();
            Assert.Same(provider, ProjectInfoProvider.GetInstance());
            provider.RegisterProject("/bin/app", new ProjectDebugInformation { WindowsNetworkDrive = @"Z:\", UnixNetworkDrive = "/src" });
            ProjectDebugInformation info;
            Assert.True(provider.GetProjectProperties("/bin/app", out info));
            Assert.Equal("/src", info.UnixNetworkDrive);
            // Registering the same program path twice throws ArgumentException.
            Assert.Throws<ArgumentException>(() => provider.RegisterProject("/bin/app", info));
            provider.ReleaseProject("/bin/app");
            Assert.False(provider.GetProjectProperties("/bin/app", out info));
        }

        [Fact]
        public void UpdateFormTellsANewVersionOrNoneAndKeepsTheStartupChoice()
        {
            var release = new Release { Path = "VSBridge", Version = new Version(2, 1, 0, 7), NavigateUrl = "http://localhost/" };
            NewVersionAvailableForm.Show(new AutoUpdateResult { IsNewVersionAvailable = true, AvailableRelease = release });
            NewVersionAvailableForm form = NewVersionAvailableForm.Instance;
            Assert.Equal("A new version of VSBridge available", Field<Label>(form, "_lblMessage").Text);
            Assert.Equal("Download VSBridge version 2.1.0.7", Field<LinkLabel>(form, "_lnkDownload").Text);

            // The second Show updates the form already held: it now reports no update and hides
            // the download link.
            NewVersionAvailableForm.Show(new AutoUpdateResult { IsNewVersionAvailable = false });
            Assert.Equal("There are no updates available", Field<Label>(form, "_lblMessage").Text);
            Assert.False(Field<LinkLabel>(form, "_lnkDownload").Visible);
            Field<CheckBox>(form, "_chkDoNotCheckOnStartup").Checked = true;
            // Close stores the checkbox value in the package settings and leaves the form
            // undisposed.
            Field<Button>(form, "_btnClose").PerformClick();
            Assert.True(GlueToVSPackage.Default.DoNotCheckForUpdateOnStartup);
            Assert.True(form.IsHandleCreated && !form.IsDisposed);
        }

        internal static T Field<T>(object owner, string name)
        {
            // Looks up a non-public instance field by name on the object's runtime type and casts
            // its value. An unknown name makes GetField return null, so GetValue throws a
            // NullReferenceException.
            return (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        }
    }
}
