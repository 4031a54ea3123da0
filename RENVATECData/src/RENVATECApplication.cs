using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using Newtonsoft.Json;
using RENVATECStrings.Properties;

namespace RENVATEC
{
    /// <summary>
    /// A language the application can show: its culture name and its own name for itself.
    /// </summary>
    public class AppLanguage
    {
        public string Key { get; set; }
        public string Name { get; set; }

        public override string ToString()
        {
            return Name;
        }
    }

    /// <summary>
    /// The application's language and resource strings. The language is the current thread's UI
    /// culture, so each web request shows its own session's language.
    /// </summary>
    public class RENVATECApplication
    {
        private const string DefaultLanguage = "en";
        private List<AppLanguage> _availableLanguages;

        public static RENVATECApplication Current { get; } = new RENVATECApplication();

        /// <summary>
        /// English, then each language whose resources ship beside the strings assembly (a culture
        /// folder holding RENVATECStrings.resources.dll), in that folder's name order.
        /// </summary>
        public IList<AppLanguage> AvailableLanguages
        {
            get
            {
                if (_availableLanguages == null)
                {
                    var assembly = typeof(Resources).Assembly;
                    string folder = Path.GetDirectoryName(new Uri(assembly.CodeBase).LocalPath);
                    var keys = new List<string> { DefaultLanguage };
                    keys.AddRange(Directory.GetDirectories(folder)
                        .Where(d => File.Exists(Path.Combine(d, assembly.GetName().Name + ".resources.dll")))
                        .Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal));
                    _availableLanguages = keys.Distinct(StringComparer.OrdinalIgnoreCase)
                        .Select(k => new AppLanguage { Key = k, Name = CultureInfo.GetCultureInfo(k).NativeName }).ToList();
                }
                return _availableLanguages;
            }
        }

        /// <summary>
        /// The available language of the UI culture, or of its parent language, else English.
        /// </summary>
        public AppLanguage CurrentLanguage
        {
            get
            {
                CultureInfo culture = Thread.CurrentThread.CurrentUICulture;
                return AvailableLanguages.FirstOrDefault(l => string.Equals(l.Key, culture.Name, StringComparison.OrdinalIgnoreCase))
                    ?? AvailableLanguages.FirstOrDefault(l => string.Equals(l.Key, culture.TwoLetterISOLanguageName, StringComparison.OrdinalIgnoreCase))
                    ?? AvailableLanguages[0];
            }
        }

        /// <summary>
        /// Makes the language (a culture name such as "de-DE") the current thread's UI culture;
        /// an empty or unknown name gives English.
        /// </summary>
        public void SetCurrentLanguage(string language)
        {
            CultureInfo culture;
            try
            {
                culture = CultureInfo.GetCultureInfo(string.IsNullOrEmpty(language) ? DefaultLanguage : language);
            }
            catch (CultureNotFoundException)
            {
                culture = CultureInfo.GetCultureInfo(DefaultLanguage);
            }
            Thread.CurrentThread.CurrentUICulture = culture;
        }

        /// <summary>
        /// The resource string of that key in the current language (null for an unknown key).
        /// </summary>
        public string GetAppResource(string key)
        {
            return Resources.ResourceManager.GetString(key);
        }

        /// <summary>
        /// Joins the parts with single slashes; without a scheme the URL gets http://. For example
        /// ("host:81/", "/QDasWeb", "main.html") gives "http://host:81/QDasWeb/main.html".
        /// </summary>
        public static string CombineUrl(params string[] parts)
        {
            string url = string.Join("/", parts.Where(p => !string.IsNullOrEmpty(p)).Select(p => p.Trim('/')));
            return url.Contains("://") ? url : "http://" + url;
        }

        /// <summary>
        /// The web client sends a boxed string as JSON text ("\"p\\\"w\"" for p"w); that text is
        /// read back to the string. Any other value is returned as it is.
        /// </summary>
        public static string UnboxingJSString(string value)
        {
            if (value != null && value.Length >= 2 && value[0] == '"' && value[value.Length - 1] == '"')
            {
                return JsonConvert.DeserializeObject<string>(value);
            }
            return value;
        }
    }
}
