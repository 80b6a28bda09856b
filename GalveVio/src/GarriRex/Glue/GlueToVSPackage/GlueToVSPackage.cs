/*
 * User-scoped settings for the package, reached through the synchronized Default instance.
 * DoNotCheckForUpdateOnStartup is stored per user and reads False until it is set and saved.
 */
using System.Configuration;

namespace GarriRex.Glue.GlueToVSPackage
{
    /// <summary>
    /// The package's user settings.
    /// </summary>
    public sealed class GlueToVSPackage : ApplicationSettingsBase
    {
        public static GlueToVSPackage Default { get; } = (GlueToVSPackage)Synchronized(new GlueToVSPackage());

        [UserScopedSetting]
        [DefaultSettingValue("False")]
        public bool DoNotCheckForUpdateOnStartup
        {
            get { return (bool)this["DoNotCheckForUpdateOnStartup"]; }
            set { this["DoNotCheckForUpdateOnStartup"] = value; }
        }
    }
}
