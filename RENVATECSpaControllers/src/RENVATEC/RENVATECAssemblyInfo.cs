using System;
using System.Linq;
using System.Reflection;

namespace RENVATEC
{
    /// <summary>
    /// Version and attribute texts of the application's entry assembly: the program's, or in a web
    /// application, which has none, this assembly (the one holding the web controllers).
    /// </summary>
    public class RENVATECAssemblyInfo
    {
        private static readonly RENVATECAssemblyInfo instance = new RENVATECAssemblyInfo(Assembly.GetEntryAssembly() ?? typeof(RENVATECAssemblyInfo).Assembly);

        private readonly Assembly assembly;

        public RENVATECAssemblyInfo(Assembly assembly)
        {
            this.assembly = assembly;
        }

        public static RENVATECAssemblyInfo GetObj()
        {
            return instance;
        }

        public string GetAppVersion()
        {
            return assembly.GetName().Version.ToString();
        }

        /// <summary>
        /// Returns the text of the named attribute: title, description, company, product,
        /// copyright, trademark, or any AssemblyMetadata key (such as builddate); an unknown name gives
        /// an empty text.
        /// </summary>
        public string EntryAssemblyAttrib(string name)
        {
            switch (name.ToLowerInvariant())
            {
                case "title": return Attribute<AssemblyTitleAttribute>(a => a.Title);
                case "description": return Attribute<AssemblyDescriptionAttribute>(a => a.Description);
                case "company": return Attribute<AssemblyCompanyAttribute>(a => a.Company);
                case "product": return Attribute<AssemblyProductAttribute>(a => a.Product);
                case "copyright": return Attribute<AssemblyCopyrightAttribute>(a => a.Copyright);
                case "trademark": return Attribute<AssemblyTrademarkAttribute>(a => a.Trademark);
            }
            AssemblyMetadataAttribute metadata = assembly.GetCustomAttributes<AssemblyMetadataAttribute>()
                .FirstOrDefault(a => string.Equals(a.Key, name, StringComparison.OrdinalIgnoreCase));
            if (metadata != null)
            {
                return metadata.Value;
            }
            return string.Empty;
        }

        private string Attribute<T>(Func<T, string> text) where T : Attribute
        {
            T attribute = assembly.GetCustomAttribute<T>();
            return attribute == null ? string.Empty : text(attribute);
        }
    }

    /// <summary>
    /// The build number and the source revision the web application was built from.
    /// </summary>
    public static class VersionInfo
    {
        public static int BuildNumber
        {
            get { return typeof(VersionInfo).Assembly.GetName().Version.Build; }
        }

        /// <summary>
        /// The revision recorded in the informational version after its '+', or an empty text.
        /// </summary>
        public static string MercurialRevision
        {
            get
            {
                var attribute = typeof(VersionInfo).Assembly.GetCustomAttribute<AssemblyInformationalVersionAttribute>();
                int plus = attribute == null ? -1 : attribute.InformationalVersion.IndexOf('+');
                return plus < 0 ? string.Empty : attribute.InformationalVersion.Substring(plus + 1);
            }
        }
    }
}
