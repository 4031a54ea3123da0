using System.Windows;
using RENVATEC;
using RENVATEC.Common.Utility;

namespace RENVATECServerSettings
{
    /// <summary>
    /// Application
    /// </summary>
    public partial class App : Application
    {
        protected override void OnStartup(StartupEventArgs e)
        {
            // The language picked in the settings window is stored for the next start.
            string language = RegAction.GetRegValue(null, "CurrentLanguage") as string;
            if (!string.IsNullOrEmpty(language))
                RENVATECApplication.Current.SetCurrentLanguage(language);
            base.OnStartup(e);
        }
    }
}
