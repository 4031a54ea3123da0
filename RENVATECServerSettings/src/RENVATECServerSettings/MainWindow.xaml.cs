using System.Windows;
using System.Windows.Controls;
using Net.DalbeTor.SOLLETIX.RENVATECServerSettings;

namespace RENVATECServerSettings
{
    /// <summary>
    /// The settings window. A ComboBox has no command, so its selection changes run the view
    /// model's commands from here.
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
            DataContext = new ServerSettingsViewModel();
        }

        private ServerSettingsViewModel ViewModel { get { return (ServerSettingsViewModel)DataContext; } }

        private void Language_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ViewModel.LanguageChangeCommand.Execute(null);
        }

        private void Upload_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ViewModel.UploadChangeCommand.Execute(null);
        }
    }
}
