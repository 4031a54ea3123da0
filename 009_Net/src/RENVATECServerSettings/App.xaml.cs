using System.Windows;

namespace RENVATECServerSettings
{
    /// <summary>
    /// Application
    /// </summary>
    public partial class App : Application
    {
    }
}
