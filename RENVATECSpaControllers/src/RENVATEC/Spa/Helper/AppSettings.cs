using System;
using System.Configuration;
using System.Web.Configuration;
using System.Web.Hosting;

namespace RENVATEC.Spa.Helper
{
    /// <summary>
    /// The web application's settings: the appSettings of its Web.config (of the application
    /// domain's configuration file when it does not run in ASP.NET). The file is read once and
    /// kept; a setting written is saved to the file and read back from then on.
    /// </summary>
    public static class AppSettings
    {
        private static readonly object writing = new object();
        private static Configuration configuration;

        private static Configuration Configuration
        {
            get
            {
                return configuration ?? (configuration = HostingEnvironment.IsHosted
                    ? WebConfigurationManager.OpenWebConfiguration("~")
                    : ConfigurationManager.OpenMappedExeConfiguration(
                        new ExeConfigurationFileMap { ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile }, ConfigurationUserLevel.None));
            }
        }

        /// <summary>
        /// Returns the value of the key, or null when the key is not set.
        /// </summary>
        public static string GetAppSetting(string key)
        {
            KeyValueConfigurationElement setting = Configuration.AppSettings.Settings[key];
            return setting == null ? null : setting.Value;
        }

        /// <summary>
        /// Writes the value of the key into the configuration file, adding the key when it is new.
        /// </summary>
        public static void SetAppSetting(string key, string value)
        {
            lock (writing)
            {
                KeyValueConfigurationCollection settings = Configuration.AppSettings.Settings;
                if (settings[key] == null)
                {
                    settings.Add(key, value);
                }
                else
                {
                    settings[key].Value = value;
                }
                Configuration.Save(ConfigurationSaveMode.Modified);
            }
        }
    }
}
