/*
 * Tests the server settings view model against a Web.config and an Uploads folder in a fresh
 * temporary directory for each test. The constructor makes that directory current and points the
 * static RENVATECServerGeneralSettings.WebConfigPath at the file written there, so every view
 * model built afterwards loads from it; Dispose restores the old directory and deletes the
 * temporary one. One test saves a change and reads it back through the web application's
 * AppSettings in a separate AppDomain; the others cover the upload folder size and clearing, and
 * the Q-DAS upload client list.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Net.DalbeTor.SOLLETIX.RENVATECServerSettings;
using RENVATEC.Common.Utility;
using RENVATEC.Spa.Helper;
using Xunit;

// The view model finds the upload folder from the startup path; under Mono that path has no
// backslash, so the folder is "Uploads" in the current directory. Each test runs in its own one.
public class ServerSettingsViewModelTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so the GUID keeps every test in its own folder.
    /// </summary>
    private readonly string _dir = Path.Combine(Path.GetTempPath(), "rss-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Captured before the constructor changes the current directory, so Dispose can restore it.
    /// </summary>
    private readonly string _oldDir = Environment.CurrentDirectory;
    private readonly string _webConfig;

    public ServerSettingsViewModelTests()
    {
        Directory.CreateDirectory(_dir);
        Environment.CurrentDirectory = _dir;
        _webConfig = RENVATECServerGeneralSettings.WebConfigPath = Path.Combine(_dir, "Web.config");
        File.WriteAllText(_webConfig, "<?xml version=\"1.0\"?>\n<configuration>\n  <appSettings>\n" +
            "    <add key=\"ServerName\" value=\"srv\" />\n    <add key=\"VaultPath\" value=\"/vault\" />\n" +
            "    <add key=\"DebugLevel\" value=\"3\" />\n  </appSettings>\n</configuration>\n");
    }

    public void Dispose()
    {
        Environment.CurrentDirectory = _oldDir;
        Directory.Delete(_dir, true);
    }

    [Fact]
    public void LoadsTheWebConfigSettingsAndSavesAChangedOne()
    {
        var vm = new ServerSettingsViewModel();
        Assert.Equal("srv", vm.ServerName);
        Assert.Equal("/vault", vm.VaultPath);
        Assert.Equal("srv", vm.QDasServerName); // none stored: the main server
        Assert.Equal("", vm.SiteName);
        Assert.Equal("Uploads    0MB", vm.UploadFolderInfo); // no upload folder yet

        vm.VaultPath = "/vault2";
        // OK saves and then closes the WPF windows, which Mono cannot load: run its save step.
        typeof(ServerSettingsViewModel).GetMethod("SaveGeneralSettings", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(vm, null);

        // the web application's AppSettings reads them, in a domain whose configuration is the Web.config
        var domain = AppDomain.CreateDomain("web", null, new AppDomainSetup
            { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = _webConfig });
        // The domain is unloaded in finally, so a failing assertion does not leave it loaded.
        try
        {
            // DoCallBack runs the static method inside the other domain; since it returns nothing,
            // the result travels back through SetData and GetData.
            domain.DoCallBack(ReadWebAppSettings);
            Assert.Equal("/vault2|srv|3", domain.GetData("read"));
        }
        finally
        {
            AppDomain.Unload(domain);
        }
    }

    private static void ReadWebAppSettings()
    {
        // Joins the three settings in order with |, giving /vault2|srv|3 after the save: the
        // changed path, the Q-DAS server name written on save from the main server name, and the
        // unchanged debug level.
        AppDomain.CurrentDomain.SetData("read", string.Join("|", new[] { "VaultPath", "QDasServerName", "DebugLevel" }.Select(AppSettings.GetAppSetting)));
    }

    [Fact]
    public void ClearingTheUploadFolderRemovesItsSubfoldersAndKeepsItsFiles()
    {
        string uploads = Path.Combine(_dir, "Uploads");
        Directory.CreateDirectory(Path.Combine(uploads, "QDAS", "x"));
        // 3 << 20 bytes is 3 MB and 3 << 19 is 1.5 MB, so the folder holds 4.5 MB in all.
        WriteFile(Path.Combine(uploads, "QDAS", "x", "a.dfq"), 3 << 20);
        WriteFile(Path.Combine(uploads, "top.bin"), 3 << 19);

        var vm = new ServerSettingsViewModel();
        Assert.Equal("Uploads    4MB", vm.UploadFolderInfo); // 4.5 MB, subfolders counted, truncated

        vm.DeleteUploadFilesCommand.Execute(null);
        Assert.Empty(Directory.GetDirectories(uploads));
        Assert.True(File.Exists(Path.Combine(uploads, "top.bin")));
        // Only the 1.5 MB top-level file is left, shown truncated as 1MB.
        Assert.Equal("Uploads    1MB", vm.UploadFolderInfo);
    }

    [Fact]
    public void UploadChangeListsTheClientsAndTheDirectoryEditsTheSelectedOne()
    {
        var vm = new ServerSettingsViewModel();
        Assert.Equal(new[] { "CMMUpload", "360Upload" }, vm.QdasUploadNames);
        vm.CurrentQdasUploadName = "CMMUpload";
        vm.UploadChangeCommand.Execute(null);
        Assert.Equal(new[] { "client1", "client2" }, vm.QdasUploadClients.Select(c => c.ClientName));

        vm.CurrentClientDirectory = "/ignored"; // no client selected
        Assert.Equal("", vm.CurrentClientDirectory);
        var changed = new System.Collections.Generic.List<string>();
        vm.PropertyChanged += (s, e) => changed.Add(e.PropertyName);
        // Selecting a client raises a change notice for CurrentClientDirectory, so views bound to
        // the directory refresh.
        vm.CurrentQdasUploadClient = vm.QdasUploadClients[1];
        Assert.Contains("CurrentClientDirectory", changed);
        vm.CurrentClientDirectory = "/q";
        // The directory setter writes through to the selected client object.
        Assert.Equal("/q", vm.QdasUploadClients[1].ClientDirecotry);
    }

    private static void WriteFile(string path, long length)
    {
        // SetLength gives the file its size without writing any content.
        using (var f = File.Create(path))
            f.SetLength(length);
    }
}
