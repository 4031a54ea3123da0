using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace RENVATEC.Common.Utility
{
    /// <summary>
    /// The web application's general server settings. They are kept in the appSettings of the web
    /// application's Web.config, the store that the web application reads them from. The settings
    /// tool sits in a folder of the web root, so the file is by default in the parent of the
    /// tool's folder.
    /// </summary>
    public class RENVATECServerGeneralSettings
    {
        /// <summary>The Web.config whose appSettings hold the settings.</summary>
        public static string WebConfigPath = Path.Combine(
            Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd('\\', '/')), "Web.config");

        public string ServerName { get; set; }
        public string SiteName { get; set; }
        public string FileServerName { get; set; }
        public string FileSiteName { get; set; }
        public string VaultPath { get; set; }
        public string QDasServerName { get; set; }
        public string QDasSiteName { get; set; }
        public string DataServerName { get; set; }

        /// <summary>Reads the settings; a key that is not there reads as an empty string.</summary>
        public void LoadSettings()
        {
            XElement appSettings = XDocument.Load(WebConfigPath).Root.Element("appSettings");
            Func<string, string> get = key => (appSettings == null ? null : (string)Find(appSettings, key)?.Attribute("value")) ?? string.Empty;
            ServerName = get("ServerName");
            SiteName = get("SiteName");
            FileServerName = get("FileServerName");
            FileSiteName = get("FileSiteName");
            VaultPath = get("VaultPath");
            QDasServerName = get("QDasServerName");
            QDasSiteName = get("QDasSiteName");
            DataServerName = get("DataServerName");
        }

        /// <summary>Writes the settings into the file, adding the keys that are not there yet.</summary>
        public void SaveSettings()
        {
            XDocument doc = XDocument.Load(WebConfigPath, LoadOptions.PreserveWhitespace);
            XElement appSettings = doc.Root.Element("appSettings");
            if (appSettings == null)
                doc.Root.Add(appSettings = new XElement("appSettings"));
            Action<string, string> set = (key, value) =>
            {
                XElement add = Find(appSettings, key);
                if (add == null)
                    appSettings.Add(add = new XElement("add", new XAttribute("key", key)));
                add.SetAttributeValue("value", value ?? string.Empty);
            };
            set("ServerName", ServerName);
            set("SiteName", SiteName);
            set("FileServerName", FileServerName);
            set("FileSiteName", FileSiteName);
            set("VaultPath", VaultPath);
            set("QDasServerName", QDasServerName);
            set("QDasSiteName", QDasSiteName);
            set("DataServerName", DataServerName);
            doc.Save(WebConfigPath, SaveOptions.DisableFormatting);
        }

        // The last <add> of a key is the one in force.
        private static XElement Find(XElement appSettings, string key)
        {
            return appSettings.Elements("add").LastOrDefault(e => (string)e.Attribute("key") == key);
        }
    }
}
