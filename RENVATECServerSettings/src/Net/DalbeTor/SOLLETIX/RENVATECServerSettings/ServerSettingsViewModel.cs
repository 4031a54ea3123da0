/*
 * Backs the server settings window. It loads a RENVATECServerGeneralSettings store and copies its
 * values into change-notifying properties for binding. On OK it copies them back, saves and closes
 * every open application window. Other commands browse for the vault folder and for per-client
 * upload folders, clear the subfolders of an Uploads folder beside the startup directory and
 * report its size, and switch the UI language by storing it in the registry and restarting. Upload
 * names and clients come from fixed lists in code, and the selected client's folder is exposed
 * through CurrentClientDirectory.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Forms;
using System.IO;
using RENVATEC;
using OblaDor.Base;
using OblaDor.Commands;
using RENVATEC.Common.Utility;
using System.Collections.ObjectModel;

namespace Net.DalbeTor.SOLLETIX.RENVATECServerSettings
{
    /// <summary>
    /// One upload client entry; its ClientDirecotry is edited in place through
    /// CurrentClientDirectory.
    /// </summary>
    public class QdasUploadClient
    {
        public string UploadName { set; get; }
        public string ClientName { set; get; }
        public string ClientDirecotry { set; get; }
    }
    public class ServerSettingsViewModel : MvvmViewModelBase
    {
        #region Commands
        public RelayCommand BrowserVaultPathCommand { get; set; }
        public RelayCommand OkCommand { get; set; }
        public RelayCommand CancelCommand { get; set; }
        public RelayCommand DeleteUploadFilesCommand { get; set; }
        public RelayCommand LanguageChangeCommand { get; set; }
        public RelayCommand UploadChangeCommand { get; set; }
        public RelayCommand BrowserUploadDirectoryCommand { get; set; }
        #endregion Commands

        #region CLR Properties
        /// <summary>
        /// Each property setter in this region raises PropertyChanged only when the new value
        /// differs, so assigning the same value again notifies nothing.
        /// </summary>
        private string _serverName = string.Empty;
        public String ServerName
        {
            get { return _serverName; }
            set
            {
                if (_serverName != value)
                {
                    _serverName = value;
                    this.RaisePropertyChanged(() => ServerName);
                }
            }
        }
        private string _siteName = string.Empty;
        public String SiteName
        {
            get { return _siteName; }
            set
            {
                if (_siteName != value)
                {
                    _siteName = value;
                    this.RaisePropertyChanged(() => SiteName);
                }
            }
        }

        private string _fileServerName = string.Empty;
        public String FileServerName
        {
            get { return _fileServerName; }
            set
            {
                if (_fileServerName != value)
                {
                    _fileServerName = value;
                    this.RaisePropertyChanged(() => FileServerName);
                }
            }
        }
        private string _fileSiteName = string.Empty;
        public String FileSiteName
        {
            get { return _fileSiteName; }
            set
            {
                if (_fileSiteName != value)
                {
                    _fileSiteName = value;
                    this.RaisePropertyChanged(() => FileSiteName);
                }
            }
        }
        private string _vaultPath = string.Empty;
        public String VaultPath
        {
            get { return _vaultPath; }
            set
            {
                if (_vaultPath != value)
                {
                    _vaultPath = value;
                    this.RaisePropertyChanged(() => VaultPath);
                }
            }
        }
        
        private string _qdasServerName = string.Empty;
        public String QDasServerName
        {
            get { return _qdasServerName; }
            set
            {
                if (_qdasServerName != value)
                {
                    _qdasServerName = value;
                    this.RaisePropertyChanged(() => QDasServerName);
                }
            }
        }        
        private string _qdasSiteName = string.Empty;
        public String QDasSiteName
        {
            get { return _qdasSiteName; }
            set
            {
                if (_qdasSiteName != value)
                {
                    _qdasSiteName = value;
                    this.RaisePropertyChanged(() => QDasSiteName);
                }
            }
        }
        private string _dataServerName = string.Empty;
        public String DataServerName
        {
            get { return _dataServerName; }
            set
            {
                if (_dataServerName != value)
                {
                    _dataServerName = value;
                    this.RaisePropertyChanged(() => DataServerName);
                }
            }
        }
        
        private string _uploadFolderInfo = string.Empty;
        public String UploadFolderInfo
        {
            get { return _uploadFolderInfo; }
            set
            {
                if (_uploadFolderInfo != value)
                {
                    _uploadFolderInfo = value;
                    this.RaisePropertyChanged(() => UploadFolderInfo);
                }
            }
        }

        private string _currentQdasUploadName = string.Empty;
        public String CurrentQdasUploadName
        {
            get { return _currentQdasUploadName; }
            set
            {
                if (_currentQdasUploadName != value)
                {
                    _currentQdasUploadName = value;
                    this.RaisePropertyChanged(() => CurrentQdasUploadName);
                }
            }
        }

        private List<string> _qdasUploadNames = new List<string>();
        public List<string> QdasUploadNames
        {
            get { return _qdasUploadNames; }
            set
            {
                if (_qdasUploadNames != value)
                {
                    _qdasUploadNames = value;
                    this.RaisePropertyChanged(() => QdasUploadNames);
                }
            }
        }
        /// <summary>
        /// Changing the selected client also notifies CurrentClientDirectory, because that property
        /// reads through to the client and bindings must refresh it.
        /// </summary>
        private QdasUploadClient _currentQdasUploadClient;
        public QdasUploadClient CurrentQdasUploadClient
        {
            get
            {
                return _currentQdasUploadClient;
            }
            set
            {
                if (_currentQdasUploadClient != value)
                {
                    _currentQdasUploadClient = value;
                    this.RaisePropertyChanged(() => CurrentQdasUploadClient);
                    this.RaisePropertyChanged(() => CurrentClientDirectory);
                }
            }
        }
        private List<QdasUploadClient> _qdasUploadClients = new List<QdasUploadClient>();
        public List<QdasUploadClient> QdasUploadClients
        {
            get { return _qdasUploadClients; }
            set
            {
                if (_qdasUploadClients != value)
                {
                    _qdasUploadClients = value;
                    this.RaisePropertyChanged(() => QdasUploadClients);
                }
            }
        }

        /// <summary>
        /// Returns an empty string when no client is selected. The setter then does nothing, so a
        /// directory chosen without a selection is discarded.
        /// </summary>
        public string CurrentClientDirectory
        {
            get
            {
                if (CurrentQdasUploadClient != null)
                    return CurrentQdasUploadClient.ClientDirecotry;
                return "";
            }
            set
            {
                if (CurrentQdasUploadClient == null)
                    return;
                CurrentQdasUploadClient.ClientDirecotry = value;
                this.RaisePropertyChanged(() => CurrentClientDirectory);
            }
        }
        private AppLanguage _currentLanguage;
        public AppLanguage CurrentLanguage
        {
            get { return _currentLanguage; }
            set
            {
                if (_currentLanguage != value)
                {
                    _currentLanguage = value;
                    this.RaisePropertyChanged(() => CurrentLanguage);
                }
            }
        }
        private ObservableCollection<AppLanguage> _languages = new ObservableCollection<AppLanguage>();
        public ObservableCollection<AppLanguage> Languages { get { return _languages; } }
        #endregion

        /// <summary>
        /// Single store shared by load and save; values move between it and the properties only
        /// through GetServerGeneralSettings and SetServerGeneralSettings.
        /// </summary>
        private RENVATECServerGeneralSettings _serverGeneralSettings = new RENVATECServerGeneralSettings();

        #region Constructors
        public ServerSettingsViewModel() : base(OblaDor.Mediator.Mediator.Instance)
        {
            // LoadGeneralSettings lets exceptions from LoadFilesInfo escape, so a failure there
            // aborts construction of the view model.
            InitCommands();
            LoadGeneralSettings();
            // These fields are assigned directly, so no change notification is raised for the
            // languages, the current language or the upload names.
            _languages = new ObservableCollection<AppLanguage>(RENVATECApplication.Current.AvailableLanguages); ;
            this._currentLanguage = RENVATECApplication.Current.CurrentLanguage;
            _qdasUploadNames = GetQdasUploads();
        }
        #endregion

        #region Command Implementations
        private void InitCommands()
        {
            this.BrowserVaultPathCommand = new RelayCommand(BrowserVaultPath_Executed);
            this.OkCommand = new RelayCommand(Ok_Executed);
            this.CancelCommand = new RelayCommand(Cancel_Executed);
            this.DeleteUploadFilesCommand = new RelayCommand(DeleteUploadFiles_Executed);
            this.LanguageChangeCommand = new RelayCommand(LanguageChange_Executed);
            this.BrowserUploadDirectoryCommand = new RelayCommand(BrowserUploadDirectory_Executed);
            this.UploadChangeCommand = new RelayCommand(UploadChange_Executed);
        }
        private void BrowserVaultPath_Executed()
        {
            try
            {
                FolderBrowserDialog dlg = new FolderBrowserDialog();
                // Starts the folder picker at the current vault path when one is set, otherwise at
                // My Computer; VaultPath changes only when the user confirms with OK.
                if (!string.IsNullOrEmpty(this.VaultPath))
                {
                    dlg.SelectedPath = this.VaultPath;
                }
                else
                {
                    dlg.RootFolder = Environment.SpecialFolder.MyComputer;
                }
                if (dlg.ShowDialog() == DialogResult.OK)
                {
                    this.VaultPath = dlg.SelectedPath;
                }
            }
            catch (Exception e)
            {
                // Any failure is shown in a message box titled with the localized Common_Failed
                // resource instead of propagating out of the command.
                System.Windows.Forms.MessageBox.Show(e.Message, RENVATECApplication.Current.GetAppResource("Common_Failed"));
            }
        }

        private void Ok_Executed()
        {
            try
            {
                // Saving comes first. If it throws, the catch shows the error and the windows stay
                // open, so the user's edits are not lost.
                SaveGeneralSettings();
                CancelCommand.Execute(null);
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message, RENVATECApplication.Current.GetAppResource("Common_Failed"));
            }
        }
        private void Cancel_Executed()
        {
            // Closes every window of the application, not only the settings window.
            foreach (Window window in System.Windows.Application.Current.Windows)
            {
                window.Close();
            }
        }


        private void DeleteUploadFiles_Executed()
        {
            try
            {
                string path = System.Windows.Forms.Application.StartupPath;
                // Takes the parent of the startup directory. For "C:\App\bin", LastIndexOf('\\')
                // is 6, the substring is "C:\App\", and the folder becomes "C:\App\Uploads".
                // LoadFilesInfo uses the same derivation.
                UploadFolderInfo = path.Substring(0, path.LastIndexOf('\\') + 1) + "Uploads";

                System.IO.DirectoryInfo dir = new System.IO.DirectoryInfo(UploadFolderInfo);
                // Only subdirectories are deleted, each recursively; files lying directly in
                // Uploads are kept and are still counted in the size below.
                foreach(var subdir in dir.GetDirectories())
                {
                    subdir.Delete(true);
                }

                // Integer division truncates: 5,000,000 bytes gives 4882 and then 4, so the label
                // reads the path, four spaces, then "4MB", and anything under 1 MB shows as 0MB.
                UploadFolderInfo += "    " + GetDirectoryLength(UploadFolderInfo) / 1024 / 1024 + "MB";

            }
            catch(Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message, RENVATECApplication.Current.GetAppResource("Common_Failed"));
            }
        }
        private void LanguageChange_Executed()
        {
            // Does nothing when no language is selected or the selection equals the running
            // language, so no restart happens for a no-op choice.
            if (this.CurrentLanguage == null || this.CurrentLanguage == RENVATECApplication.Current.CurrentLanguage)
                return;
            

            // Stores the key under the registry value CurrentLanguage, which App.OnStartup reads
            // on the next start to apply the language.
            RegAction.SetRegValue(null, "CurrentLanguage", this.CurrentLanguage.Key);
            System.Windows.Application.Current.Shutdown();
            // Shutdown ends the WPF application and Application.Restart starts a new instance,
            // which then picks up the stored language.
            System.Windows.Forms.Application.Restart();
        }

        private void UploadChange_Executed()
        {
            var name = CurrentQdasUploadName;

            // Builds a new list of two fixed clients and assigns it. The new reference makes the
            // setter raise PropertyChanged for QdasUploadClients, and any directories edited on
            // the previous list are replaced.
            List<QdasUploadClient> uploadClients = new List<QdasUploadClient>();
            //Load QdasUploadClients
            QdasUploadClient qdasClient = new QdasUploadClient();
            qdasClient.UploadName = "CMMUpload";
            qdasClient.ClientName = "client1";
            qdasClient.ClientDirecotry = "c:/qdasupload";

            QdasUploadClient qdasClient1 = new QdasUploadClient();
            qdasClient1.UploadName = "CMMUpload";
            qdasClient1.ClientName = "client2";
            qdasClient1.ClientDirecotry = "c:/qdasupload1";

            uploadClients.Add(qdasClient);
            uploadClients.Add(qdasClient1);
            QdasUploadClients = uploadClients;
        }

        private void BrowserUploadDirectory_Executed()
        {
            try
            {
                FolderBrowserDialog dlg = new FolderBrowserDialog();
                // The picker starts at the vault path, not at the selected client's directory. The
                // result goes through CurrentClientDirectory, so it is dropped when no client is
                // selected.
                if (!string.IsNullOrEmpty(this.VaultPath))
                {
                    dlg.SelectedPath = this.VaultPath;
                }
                else
                {
                    dlg.RootFolder = Environment.SpecialFolder.MyComputer;
                }
                if (dlg.ShowDialog() == DialogResult.OK)
                {
                    this.CurrentClientDirectory = dlg.SelectedPath;
                }
            }
            catch (Exception e)
            {
                System.Windows.Forms.MessageBox.Show(e.Message, RENVATECApplication.Current.GetAppResource("Common_Failed"));
            }
        }
        #endregion

        private void LoadGeneralSettings()
        {
            // The order is: load from the store, copy into the properties, then compute the
            // Uploads label. The copy depends on the values already being loaded.
            _serverGeneralSettings.LoadSettings();

            GetServerGeneralSettings();

            LoadFilesInfo();
        }
        private void SaveGeneralSettings()
        {
            // Properties are copied into the store before SaveSettings, so what gets saved is the
            // current edited state.
            SetServerGeneralSettings();

            _serverGeneralSettings.SaveSettings();
        }

        private void GetServerGeneralSettings()
        {
            ServerName = _serverGeneralSettings.ServerName;
            SiteName = _serverGeneralSettings.SiteName;
            FileServerName = _serverGeneralSettings.FileServerName;
            FileSiteName = _serverGeneralSettings.FileSiteName;
            VaultPath = _serverGeneralSettings.VaultPath;
            // An empty or null QDasServerName falls back to ServerName. For example, ServerName
            // "srv1" with an empty QDasServerName shows "srv1", and SetServerGeneralSettings later
            // saves it.
            QDasServerName = !string.IsNullOrEmpty(_serverGeneralSettings.QDasServerName) ?
                _serverGeneralSettings.QDasServerName : _serverGeneralSettings.ServerName;
            QDasSiteName = _serverGeneralSettings.QDasSiteName;
            DataServerName = _serverGeneralSettings.DataServerName;
        }
        private void SetServerGeneralSettings()
        {
            _serverGeneralSettings.ServerName = ServerName;
            _serverGeneralSettings.SiteName = SiteName;
            _serverGeneralSettings.FileServerName = FileServerName;
            _serverGeneralSettings.FileSiteName = FileSiteName;
            _serverGeneralSettings.VaultPath = VaultPath;
            _serverGeneralSettings.QDasServerName = QDasServerName;
            _serverGeneralSettings.QDasSiteName = QDasSiteName;
            _serverGeneralSettings.DataServerName = DataServerName;
        }

        /// <summary>
        /// Fixed list of two upload names that the constructor uses to fill QdasUploadNames.
        /// </summary>
        private List<string> GetQdasUploads()
        {
            List<string> uploads = new List<string>()
            {
                "CMMUpload", "360Upload"
            };
            return uploads;
        }

        private void LoadFilesInfo()
        {
            try
            {
                string path = System.Windows.Forms.Application.StartupPath;
                UploadFolderInfo = path.Substring(0, path.LastIndexOf('\\') + 1) + "Uploads";

                // Reports the size without deleting anything; when Uploads does not exist,
                // GetDirectoryLength gives 0 and the label ends in "0MB".
                UploadFolderInfo += "    " + GetDirectoryLength(UploadFolderInfo) / 1024 / 1024 + "MB";
            }
            catch(Exception ex)
            {
                // Rethrows with the original stack trace, so the failure reaches
                // LoadGeneralSettings and then the constructor.
                throw;
            }

        }

        /// <summary>
        /// Returns the total byte length of every file under dirPath at any depth. For example, a
        /// folder holding a 100-byte file and a subfolder with a 50-byte file gives 150.
        /// </summary>
        private long GetDirectoryLength(string dirPath)
        {
            //判断给定的路径是否存在,如果不存在则退出
            if (!System.IO.Directory.Exists(dirPath))
                return 0;
            // A long holds the running total because sums of file lengths can exceed the int
            // range.
            long len = 0;

            //定义一个DirectoryInfo对象
            DirectoryInfo di = new DirectoryInfo(dirPath);

            //通过GetFiles方法,获取di目录中的所有文件的大小
            foreach (FileInfo fi in di.GetFiles())
            {
                len += fi.Length;
            }

            //获取di中所有的文件夹,并存到一个新的对象数组中,以进行递归
            DirectoryInfo[] dis = di.GetDirectories();
            if (dis.Length > 0)
            {
                for (int i = 0; i < dis.Length; i++)
                {
                    // Each subfolder's total comes from a recursive call, so the recursion goes as
                    // deep as the folders are nested.
                    len += GetDirectoryLength(dis[i].FullName);
                }
            }
            return len;
        }

        /// <summary>
        /// Overrides of the base view model's lifecycle hooks; neither one does any work here.
        /// </summary>
        public override void Load()
        {
        }

        public override void UnLoad()
        {
        }
    }
}
