using System.Configuration;
using System.Web.Configuration;
using System.Web.Hosting;

namespace RENVATEC.Spa.Helper
{
    /// <summary>
    /// The web application's settings: the appSettings of its Web.config (of the application
    /// domain's configuration file when it does not run in ASP.NET).
    /// </summary>
    public static class AppSettings
    {
        /// <summary>
        /// Returns the value of the key, or null when the key is not set.
        /// </summary>
        public static string GetAppSetting(string key)
        {
            return ConfigurationManager.AppSettings[key];
        }

        /// <summary>
        /// Writes the value of the key into the configuration file, adding the key when it is new,
        /// and reloads the settings so that the next read sees it.
        /// </summary>
        public static void SetAppSetting(string key, string value)
        {
            Configuration config = HostingEnvironment.IsHosted
                ? WebConfigurationManager.OpenWebConfiguration("~")
                : ConfigurationManager.OpenMappedExeConfiguration(
                    new ExeConfigurationFileMap { ExeConfigFilename = System.AppDomain.CurrentDomain.SetupInformation.ConfigurationFile }, ConfigurationUserLevel.None);
            KeyValueConfigurationCollection settings = config.AppSettings.Settings;
            if (settings[key] == null)
            {
                settings.Add(key, value);
            }
            else
            {
                settings[key].Value = value;
            }
            config.Save(ConfigurationSaveMode.Modified);
            ConfigurationManager.RefreshSection("appSettings");
        }
    }
}
