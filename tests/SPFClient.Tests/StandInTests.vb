Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports SPF.Client
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Interface

''' <summary>
''' Test fixture: the SPF server stand-in (stubs/SPFServer, copied next to the tests) started with
''' mono on a free port of 127.0.0.1, with its seed data, and stopped after the tests.
''' </summary>
Public NotInheritable Class StandInServer
    Implements IDisposable

    Public ReadOnly Host As String
    ''' <summary>
    ''' The server process started by the constructor; Dispose kills it if it is still running.
    ''' </summary>
    Private ReadOnly mobjProcess As Process

    Public Sub New()
        ' Binding a listener to port 0 lets the operating system choose a free loopback port,
        ' which is read back and then released so the server process can bind it.
        Dim objProbe As New TcpListener(IPAddress.Loopback, 0)
        objProbe.Start()
        Host = "127.0.0.1:" & CType(objProbe.LocalEndpoint, IPEndPoint).Port
        objProbe.Stop()
        Dim strExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SPFServer.exe")
        mobjProcess = Process.Start(New ProcessStartInfo("mono", """" & strExe & """ " & Host.Split(":"c)(1)) With {.UseShellExecute = False})
        ' Polls the ping page up to 100 times with 200 ms pauses, about 20 seconds plus request
        ' time, and returns on the first successful download.
        For intTry As Integer = 1 To 100
            Try
                Using objClient As New WebClient
                    objClient.DownloadString("http://" & Host & "/SPFServer/ping.html")
                End Using
                Return
            Catch ex As WebException When Not mobjProcess.HasExited
                Threading.Thread.Sleep(200)
            End Try
        Next
        ' Reached only when all 100 tries failed while the process stayed alive.
        Throw New InvalidOperationException("The SPF server stand-in did not start.")
    End Sub

    ''' <summary>
    ''' Each call builds a new connection with one server entry, so every call returns an
    ''' independent session; the tests use this to read results back in a second session.
    ''' </summary>
    Public Function LogIn(ByVal pstrUser As String, ByVal pstrPassword As String) As SPFSession
        Dim objConnection As New SPFConnection
        objConnection.Servers.Add("Stand-in", Host, "SPFServer")
        objConnection.Servers.SelectedIndex = 0
        Return objConnection.Login(pstrUser, pstrPassword, "", "", "", "", True, "host1", "false")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is called only on a live process because it throws on one that has exited; the wait
        ' is capped at ten seconds so disposal cannot hang the test run.
        If Not mobjProcess.HasExited Then mobjProcess.Kill()
        mobjProcess.WaitForExit(10000)
    End Sub
End Class

''' <summary>The client's jobs through 010 against the SPF server stand-in.</summary>
Public Class StandInTests
    Implements IClassFixture(Of StandInServer)

    ''' <summary>
    ''' xUnit creates one StandInServer for all tests in this class and passes it to each test
    ''' instance's constructor.
    ''' </summary>
    Private ReadOnly mobjServer As StandInServer

    Public Sub New(ByVal pobjServer As StandInServer)
        mobjServer = pobjServer
    End Sub

    <Fact>
    Public Sub LoginOpensASessionForTheUserWithItsRoles()
        Dim objSession As SPFSession = mobjServer.LogIn("operator", "operator")

        Assert.False(String.IsNullOrEmpty(objSession.SessionID))
        Assert.Equal("operator", objSession.User.SPFLoginName)
        ' The operator account must have exactly one role, compared by name.
        Assert.Equal({"RENVATECViewerRole"}, objSession.RoleCollection.Cast(Of IObject).Select(Function(r) r.Name).ToArray)
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsRefused()
        Dim objError As SPFServerException = Assert.Throws(Of SPFServerException)(Function() mobjServer.LogIn("admin", "wrong"))
        Assert.Contains("Invalid username or password", objError.Message)
    End Sub

    <Fact>
    Public Sub QueryByNameFindsTheMatchingMachines()
        Dim objFound As IEnumerable(Of IObject) = mobjServer.LogIn("admin", "admin").GetObjectsByName("CMM*", "IMMSMachine").Cast(Of IObject)()

        Dim strNames() As String = objFound.Select(Function(o) o.Name).ToArray
        Assert.Contains("CMM-01", strNames)
        Assert.Contains("CMM-02", strNames)
        ' Every result must start with "CMM", so the trailing asterisk has to act as a prefix
        ' match in the name query.
        Assert.All(strNames, Sub(n) Assert.StartsWith("CMM", n))
        Assert.Equal("SN-1001", objFound.First(Function(o) o.Name = "CMM-01").Interfaces("IMMSMachine").Properties("RENVATECMachineSerialNumber").ToString)
    End Sub

    <Fact>
    Public Sub ACreatedObjectIsCommittedAndReadBackInAnotherSession()
        Dim objSession As SPFSession = mobjServer.LogIn("admin", "admin")
        Dim objMachine As IObject = objSession.ClientSchema("RENVATECMachine").Instantiate(True)
        ' A GUID suffix keeps the name unique across runs against the same server data, so the
        ' later Single lookup finds exactly one object.
        objMachine.Name = "Gauge-" & Guid.NewGuid().ToString("N")
        objMachine.Interfaces("IMMSMachine").Properties("RENVATECMachineSerialNumber").SetValue("SN-9001")

        objMachine.Commit()

        ' Commit must assign an OBID; comparing it with the object found through the operator
        ' session shows the object was stored on the server and not only held by the first
        ' session.
        Assert.False(String.IsNullOrEmpty(objMachine.OBID))
        Dim objBack As IObject = mobjServer.LogIn("operator", "operator").GetObjectsByName(objMachine.Name, "IMMSMachine").Cast(Of IObject).Single
        Assert.Equal(objMachine.OBID, objBack.OBID)
        Assert.Equal("SN-9001", objBack.Interfaces("IMMSMachine").Properties("RENVATECMachineSerialNumber").ToString)
    End Sub

    <Fact>
    Public Sub AnUploadedFileIsDownloadedWithItsContent()
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "spfclient-tests-" & Guid.NewGuid().ToString("N"))
        Dim strSource As String = Path.Combine(strDir, "probe.prg")
        Directory.CreateDirectory(strDir)
        File.WriteAllText(strSource, "MOVE X5 Y5" & vbLf & "MEASURE PLANE" & vbLf)
        Dim objSession As SPFSession = mobjServer.LogIn("admin", "admin")
        Dim objFileObject As IObject = objSession.ClientSchema("RENVATECFile").Instantiate(True)
        objFileObject.Name = "probe.prg"
        Dim objFile As ISPFFile = CType(objFileObject.Interfaces("ISPFFile"), ISPFFile)
        ' The steps run in this order: set the local file, upload its content, commit the object,
        ' then download.
        objFile.SetFileInfo(New FileInfo(strSource))

        objFile.UploadToSPFServer()
        objFileObject.Commit()
        Dim strDownloaded As String = objFile.Download(Path.Combine(strDir, "download"))

        ' Download returns the full path of the file it wrote, which is the given directory joined
        ' with the file's name.
        Assert.Equal(Path.Combine(strDir, "download", "probe.prg"), strDownloaded)
        Assert.Equal(File.ReadAllText(strSource), File.ReadAllText(strDownloaded))
        ' The temporary directory is deleted only when every assertion above passes.
        Directory.Delete(strDir, True)
    End Sub

End Class
