Imports System.ComponentModel
Imports System.ComponentModel.Composition.Hosting
Imports System.Windows.Forms
Imports System.Windows.Threading
Imports System.Xml
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Classes
Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Classes
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.OSDialogs.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.OSDialogs.Services
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.SPEDialog.Classes
Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Classes
Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Services
Imports Pelrenor.SPECP.Client.Infrastructure.Services.Configuration.Classes
Imports Pelrenor.SPECP.Client.Infrastructure.Services.Configuration.Interfaces

''' <summary>
''' Each test builds its own SPEMessageBarService, so no message lists carry over from one test to
''' the next.
''' </summary>
Public Class MessageBarTests

    <Fact>
    Public Sub EachKindGoesToItsOwnListAndCloseEmptiesThemAll()
        Dim objBar As New SPEMessageBarService()
        objBar.ShowInformation("info")
        objBar.ShowWarning("warning", "more")
        ' ShowError returns the item it added, so the test can compare it by reference; with no
        ' more-information text given, the message itself is expected as MoreInformation.
        Dim objError As SPEMessageBarItem = objBar.ShowError("error", Nothing, New Object() {1})
        objBar.ShowSuccess("done")
        ' One call per kind should put exactly one item in each of the four lists; asserting on an
        ' array reports all four counts together when it fails.
        Assert.Equal({1, 1, 1, 1}, {objBar.InformationMessages.Count, objBar.WarningMessages.Count, objBar.ErrorMessages.Count, objBar.SuccessMessages.Count})
        Assert.Equal("more", objBar.WarningMessages(0).MoreInformation)
        Assert.Equal("error", objError.MoreInformation)
        Assert.Same(objError, objBar.ErrorMessages(0))
        ' Close is expected to empty every list, which the summed count of zero checks in a single
        ' assertion.
        objBar.Close()
        Assert.Equal(0, objBar.InformationMessages.Count + objBar.WarningMessages.Count + objBar.ErrorMessages.Count + objBar.SuccessMessages.Count)
    End Sub

    <Fact>
    Public Sub SuccessMessagesClearThemselvesAfterSevenSecondsWhileTheOthersStay()
        Dim objBar As New SPEMessageBarService()
        objBar.ShowSuccess("saved")
        objBar.ShowError("failed")
        ' PushFrame runs this thread's dispatcher queue until the timer sets Continue to False, so
        ' dispatcher timers started on this thread can fire without a window.
        Dim objFrame As New DispatcherFrame()
        ' The first wait is 6 seconds, less than the seven seconds in the test name, so the
        ' success message must still be listed afterwards.
        Dim objTimer As New DispatcherTimer(TimeSpan.FromSeconds(6), DispatcherPriority.Normal, Sub(s, e) objFrame.Continue = False, Dispatcher.CurrentDispatcher)
        objTimer.Start()
        Dispatcher.PushFrame(objFrame)
        Assert.Equal(1, objBar.SuccessMessages.Count)
        objFrame = New DispatcherFrame()
        ' The second wait adds 2 seconds, 8 in total and past seven, so the success message must
        ' be gone while the error message stays.
        objTimer.Interval = TimeSpan.FromSeconds(2)
        objTimer.Start()
        Dispatcher.PushFrame(objFrame)
        ' Stopping the timer keeps its tick from firing again after the test has ended.
        objTimer.Stop()
        Assert.Equal(0, objBar.SuccessMessages.Count)
        Assert.Equal(1, objBar.ErrorMessages.Count)
    End Sub

    <Fact>
    Public Sub SeveralItemsBringTheChosenOneToTheFrontAndNothingIsIgnored()
        Dim objBar As New SPEMessageBarService()
        Dim objItems As New List(Of ISPEMessageBarItem) From {New SPEMessageBarItem("a"), New SPEMessageBarItem("b")}
        Dim objFront As New List(Of String)
        For Each objItem As SPEMessageBarItem In objItems
            ' Records the message of each item that is brought to the front, so the list shows
            ' both which items were activated and in what order.
            AddHandler objItem.RequestBringToFront, Sub(sender) objFront.Add(sender.Message)
        Next
        ' With the default activation the first item, a, is expected to be brought to the front.
        objBar.ShowWarning(objItems)
        ' With SPEMessageBarActivate.Last the last item, b, is expected instead, so the two calls
        ' together give a and then b.
        objBar.ShowWarning(objItems, SPEMessageBarActivate.Last)
        ' An empty list and a null single item are expected to add nothing and to bring nothing to
        ' the front.
        objBar.ShowWarning(New List(Of ISPEMessageBarItem))
        objBar.ShowWarning(CType(Nothing, ISPEMessageBarItem))
        Assert.Equal({"a", "b"}, objFront)
        ' Four is two list calls times two items: adding the same items a second time adds them
        ' again rather than skipping them.
        Assert.Equal(4, objBar.WarningMessages.Count)
    End Sub

End Class

Public Class DialogTests

    ''' <summary>Presses the accept button of the next dialog once it is open (Windows Forms dialogs, as under Mono).</summary>
    Private Sub AcceptNextDialog(pstrButton As String)
        ' A Windows Forms timer ticks on the UI thread, so it still runs while the modal dialog's
        ' message loop is active.
        Dim objTimer As New Timer() With {.Interval = 500}
        AddHandler objTimer.Tick,
            Sub()
                ' The most recently opened form is taken to be the dialog; if it or its button is
                ' not there yet, the tick returns and the next tick tries again.
                Dim objForm As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault()
                Dim objButton As Button = If(objForm Is Nothing, Nothing, FindButton(objForm, pstrButton))
                If objButton Is Nothing Then Return
                ' The timer is disposed before the click so it cannot press a button in a later
                ' dialog of the same test.
                objTimer.Dispose()
                objButton.PerformClick()
            End Sub
        objTimer.Start()
    End Sub

    ''' <summary>
    ''' Depth-first search through nested controls for the first button whose text matches exactly;
    ''' Nothing when no button matches.
    ''' </summary>
    Private Function FindButton(pobjParent As Control, pstrText As String) As Button
        For Each objControl As Control In pobjParent.Controls
            If TypeOf objControl Is Button AndAlso objControl.Text = pstrText Then Return DirectCast(objControl, Button)
            Dim objFound As Button = FindButton(objControl, pstrText)
            If objFound IsNot Nothing Then Return objFound
        Next
        Return Nothing
    End Function

    Private Function Container() As CompositionContainer
        ' Each call builds a new container from a catalogue holding only the three dialog service
        ' types, so every lookup gets a new service instance.
        Return New CompositionContainer(New TypeCatalog(GetType(SPEOpenDialogService), GetType(SPESaveDialogService), GetType(SPEBrowseFolderDialogService)))
    End Function

    <Fact>
    Public Sub OpenSaveAndFolderDialogsGiveTheChosenPaths()
        ' A folder with a unique name keeps this test's files apart from other runs and from
        ' everything else in the temp folder.
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        File.WriteAllText(Path.Combine(strFolder, "routine.xml"), "<routine/>")

        Dim objOpen As ISPEOpenDialogService = Container().GetExportedValue(Of ISPEOpenDialogService)()
        objOpen.Directory = strFolder
        objOpen.FileName = "routine.xml"
        objOpen.Filter = "XML files|*.xml"
        ' The accept timer has to be armed before Browse, because Browse does not return until the
        ' dialog closes.
        AcceptNextDialog("Open")
        Assert.Equal(DialogResult.OK, objOpen.Browse())
        ' After OK, FileName is expected to come back as the full path in the chosen folder, and
        ' FileNames to hold just that one path.
        Assert.Equal(Path.Combine(strFolder, "routine.xml"), objOpen.FileName)
        Assert.Equal({objOpen.FileName}, objOpen.FileNames)

        Dim objSave As ISPESaveDialogService = Container().GetExportedValue(Of ISPESaveDialogService)()
        objSave.Directory = strFolder
        objSave.FileName = "copy.xml"
        objSave.Filter = "XML files|*.xml"
        AcceptNextDialog("Save")
        Assert.Equal(DialogResult.OK, objSave.Browse())
        Assert.Equal(Path.Combine(strFolder, "copy.xml"), objSave.FileName)
        ' The save service is expected to keep the chosen folder in Directory after the dialog
        ' closes.
        Assert.Equal(strFolder, objSave.Directory)

        Dim objBrowse As ISPEBrowseFolderDialogService = Container().GetExportedValue(Of ISPEBrowseFolderDialogService)()
        objBrowse.Directory = strFolder
        AcceptNextDialog("OK")
        Assert.Equal(DialogResult.OK, objBrowse.Browse())
        Assert.Equal(strFolder, objBrowse.Directory)
    End Sub

    <Fact>
    Public Sub ACancelledDialogStillCopiesTheNameBack()
        Dim objOpen As ISPEOpenDialogService = Container().GetExportedValue(Of ISPEOpenDialogService)()
        ' An empty folder of its own: Mono's file dialog can hang on closing while it draws thumbnails of pictures in the folder.
        objOpen.Directory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        objOpen.FileName = "missing.xml"
        AcceptNextDialog("Cancel")
        ' Even after Cancel, the name shown in the dialog is expected to be copied back to
        ' FileName; only its file part is compared.
        Assert.Equal(DialogResult.Cancel, objOpen.Browse())
        Assert.Equal("missing.xml", Path.GetFileName(objOpen.FileName))
    End Sub

End Class

Public Class ConfigurationTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test points the user-settings folder at a
    ''' new empty temp folder and starts without saved user settings.
    ''' </summary>
    Public Sub New()
        UserSettingsFileProvider.Folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    End Sub

    Private Function NewService() As ISPEConfigurationService
        ' Each call builds a new container and so a new service, which lets a test check that
        ' settings written by one service are read by the next.
        Return New CompositionContainer(New TypeCatalog(GetType(SPEConfigurationService), GetType(HostSettings))).GetExportedValue(Of ISPEConfigurationService)()
    End Function

    <Fact>
    Public Sub ServersComeFromTheConfigurationFileAndCannotBeEdited()
        Dim objServers = NewService().Servers
        ' Servers from the configuration file come back in file order.
        Assert.Equal({"Plain", "Secure"}, objServers.Select(Function(s) s.Name))
        Assert.Equal("http://127.0.0.1:8080/SPF/ping.html", objServers(0).StartURL)
        ' The second server is the secure one: its start URL uses https and another port, and it
        ' is marked trusted.
        Assert.Equal("https://127.0.0.1:8443/SPF/ping.html", objServers(1).StartURL)
        Assert.True(objServers(1).Trusted)
        ' No server read from the configuration file may be edited.
        Assert.All(objServers, Sub(s) Assert.False(s.Editable))
    End Sub

    <Fact>
    Public Sub AnAddedServerIsSelectedAndComesBackEditableWithTheSelectionAtTheNextStart()
        Dim objService = NewService()
        ' A fresh user folder holds no saved selection, so nothing is selected at first.
        Assert.Null(objService.SelectedServer)
        ' Adding a server to the list is expected to select it straight away.
        objService.Servers.Add(New SPFServer("Mine", "127.0.0.1:9000", "SPF", False, True, False))
        Assert.Equal("Mine", objService.SelectedServer.Name)
        ' Saving the second configured server as the selection replaces the added one, so the next
        ' start should select Secure, not Mine.
        objService.UpdateConfigFileSelectedServer(objService.Servers(1))

        Dim objNext = NewService()
        ' The next service lists the configured servers first and then the user's added server,
        ' which is the only editable one.
        Assert.Equal({"Plain", "Secure", "Mine"}, objNext.Servers.Select(Function(s) s.Name))
        Assert.True(objNext.Servers(2).Editable)
        Assert.False(objNext.Servers(0).Editable)
        Assert.Equal("Secure", objNext.SelectedServer.Name)
    End Sub

    <Fact>
    Public Sub UserSettingsAreKeptPerScopeAndReadBackByTheirType()
        Dim objService = NewService()
        objService.SetLocalUserSetting("Factory", "Plant 1")
        ' The generic setter and getter keep the type, so the value comes back as the Integer 25
        ' rather than as text.
        objService.SetRoamingUserSetting(Of Integer)("PageSize", 25)
        objService.SetProductTheme("Shadow")
        Dim objNext = NewService()
        Assert.Equal("Plant 1", objNext.GetLocalUserSetting("Factory"))
        Assert.Equal(25, objNext.GetRoamingUserSetting(Of Integer)("PageSize"))
        Assert.Equal("Shadow", objNext.GetProductTheme())
        ' An unknown key gives Nothing rather than an exception.
        Assert.Null(objNext.GetRoamingUserSetting("Unknown"))
        ' Local settings are expected to be stored in local.xml inside the user-settings folder.
        Assert.True(File.Exists(Path.Combine(UserSettingsFileProvider.Folder, "local.xml")))
    End Sub

    <Fact>
    Public Sub InvalidUserSettingsAreRefused()
        Dim objService = NewService()
        ' An empty key, a null value and a whitespace-only key are refused with
        ' ArgumentNullException; a value whose type cannot be serialized is refused with
        ' ArgumentException.
        Assert.Throws(Of ArgumentNullException)(Sub() objService.SetLocalUserSetting("", "x"))
        Assert.Throws(Of ArgumentNullException)(Sub() objService.SetRoamingUserSetting("Theme", Nothing))
        Assert.Throws(Of ArgumentException)(Sub() objService.SetLocalUserSetting("Bad", New NotSerializable()))
        Assert.Throws(Of ArgumentNullException)(Sub() objService.GetApplicationSetting(Of String)(" "))
    End Sub

    ''' <summary>
    ''' A plain class without the Serializable attribute, used as a value the settings store is
    ''' expected to refuse.
    ''' </summary>
    Private Class NotSerializable
    End Class

    <Fact>
    Public Sub ApplicationSettingsAreReadAndATimeoutThatIsNoNumberFallsBackToOneMinute()
        Dim objService = NewService()
        Assert.Equal("Images", objService.GetImagesDirectory())
        ' The test name says the configured timeout is not a number, so the fallback of 60000
        ' milliseconds, one minute, is expected.
        Assert.Equal(60000, objService.GetRequestTimoutMilliseconds())
        ' A key missing from the application settings gives the default passed in.
        Assert.Equal("fallback", objService.GetApplicationSetting("Missing", "fallback"))
    End Sub

End Class

Public Class ExceptionsMachineTests

    <Fact>
    Public Sub AnExceptionChainBecomesXmlWithTheInnerFramesFirst()
        Dim objException As Exception = Nothing
        ' Both exceptions are really thrown, so each has a stack trace whose frames lie in this
        ' method.
        Try
            Try
                Throw New FormatException("inner text")
            Catch exc As FormatException
                Throw New InvalidOperationException("outer text", exc)
            End Try
        Catch exc As InvalidOperationException
            objException = exc
        End Try
        Dim objMachine As New ExceptionsMachine(objException)
        ' InnerException holds the message of the innermost exception in the chain.
        Assert.Equal("inner text", objMachine.InnerException)
        Dim objRoot As XmlElement = objMachine.ExceptionsXML.DocumentElement
        Assert.Equal("SPEErrors", objRoot.Name)
        ' Exceptions are expected inner first: the FormatException before the
        ' InvalidOperationException that wraps it.
        Dim objExceptions = objRoot.SelectNodes("StackTrace/Exception").Cast(Of XmlElement)().ToList()
        Assert.Equal({"FormatException", "InvalidOperationException"}, objExceptions.Select(Function(x) x.GetAttribute("Type")))
        Assert.Equal("outer text", objExceptions(1).GetAttribute("Message"))
        ' Every frame element under the root names this test method, because both exceptions were
        ' thrown here.
        Assert.All(objRoot.ChildNodes.Cast(Of XmlElement)(), Sub(x) Assert.Equal("AnExceptionChainBecomesXmlWithTheInnerFramesFirst", x.GetAttribute("Method")))
    End Sub

    <Fact>
    Public Sub AServerExceptionIsReadFromItsStackTraceText()
        ' The server text has two frames; only the first names a source file and a line.
        Dim objException As New Global.SPF.Server.SerializableException("server failed",
            "   at Plant.Routines.Load(String id) in C:\src\Routines.vb:line 12" & Environment.NewLine & "   at Plant.Service.Run()")
        Dim objFrames = New ExceptionsMachine(objException).ExceptionsXML.DocumentElement.ChildNodes.Cast(Of XmlElement)().ToList()
        Assert.Equal(2, objFrames.Count)
        ' From the first text line come the file path, the method name with its argument list
        ' emptied, and 12 taken from the line suffix.
        Assert.Equal({"C:\src\Routines.vb", "Load()", "12"}, {objFrames(0).GetAttribute("File"), objFrames(0).GetAttribute("Method"), objFrames(0).GetAttribute("LineNo")})
        ' The exception itself is attached to the first frame only; the second frame has no child
        ' nodes.
        Assert.Equal("server failed", objFrames(0).SelectSingleNode("Exception/@Message").Value)
        Assert.Equal("Run()", objFrames(1).GetAttribute("Method"))
        Assert.Equal(0, objFrames(1).ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub AServerExceptionInsideAThrownOneKeepsItsFramesInOrderAheadOfTheOuterFrames()
        Dim objException As Exception = Nothing
        ' Lines of the server's text may be separated by more than one line break.
        Dim strBreak As String = Environment.NewLine & Environment.NewLine
        Try
            ' The server exception is the inner one, so its three text frames are expected first
            ' in text order, then this method's frame from the outer throw; the blank lines
            ' between text lines add no frames.
            Throw New InvalidOperationException("outer", New Global.SPF.Server.SerializableException("server failed",
                "   at Plant.Routines.Load()" & strBreak & "   at Plant.Routines.Check()" & strBreak & "   at Plant.Service.Run()"))
        Catch exc As InvalidOperationException
            objException = exc
        End Try
        Dim objFrames = New ExceptionsMachine(objException).ExceptionsXML.DocumentElement.ChildNodes.Cast(Of XmlElement)().ToList()
        Assert.Equal({"Load()", "Check()", "Run()", "AServerExceptionInsideAThrownOneKeepsItsFramesInOrderAheadOfTheOuterFrames"}, objFrames.Select(Function(x) x.GetAttribute("Method")))
    End Sub

    <Fact>
    Public Sub AServerExceptionWithoutStackTextGetsOnePlaceholderFrame()
        ' Empty and null stack text are both expected to give one frame whose method is Unknown.
        For Each strStackTrace As String In {"", Nothing}
            Dim objFrames = New ExceptionsMachine(New Global.SPF.Server.SerializableException("lost", strStackTrace)).ExceptionsXML.DocumentElement.ChildNodes
            Assert.Equal(1, objFrames.Count)
            Assert.Equal("Unknown", DirectCast(objFrames(0), XmlElement).GetAttribute("Method"))
        Next
    End Sub

    <Fact>
    Public Sub AnExceptionNeverThrownHasNoFramesAndNothingIsRefused()
        ' Exceptions that were created but never thrown have no stack trace, so the XML is only
        ' the empty root, while the inner message is still taken.
        Dim objMachine As New ExceptionsMachine(New Exception("outer", New Exception("cause")))
        Assert.Equal("cause", objMachine.InnerException)
        Assert.Equal("<SPEErrors />", objMachine.ExceptionsXML.OuterXml)
        ' A null exception is refused when the machine is constructed.
        Assert.Throws(Of ArgumentNullException)(Function() New ExceptionsMachine(Nothing))
    End Sub

End Class

Public Class LoggerTests

    <Fact>
    Public Sub EntriesAreWrittenByLevelAndVerboseIsFilteredOut()
        ' Path.GetFullPath resolves the file name against the current working directory.
        Dim strLog As String = Path.GetFullPath("infrastructure-tests.log")
        ' A unique marker picks out this run's lines from whatever the log file already holds.
        Dim strMarker As String = Guid.NewGuid().ToString("N")
        Dim objLogger As New SPELogger()
        objLogger.Info("info " & strMarker)
        objLogger.Warning("warning " & strMarker)
        ' Five calls but only three lines are expected: the Verbose entry is filtered out, and so
        ' is the Info entry sent to the category Unconfigured.
        objLogger.Verbose("verbose " & strMarker)
        objLogger.Exception(New TimeoutException("error " & strMarker))
        objLogger.Info("other " & strMarker, "Unconfigured")
        Dim objLines = File.ReadAllLines(strLog).Where(Function(l) l.Contains(strMarker)).ToList()
        Assert.Equal(3, objLines.Count)
        Assert.Contains("|Information|General|3|", objLines(0))
        Assert.Contains("|Warning|General|2|", objLines(1))
        ' The exception line has to end with exactly these fields and then the exception's
        ' message.
        Assert.EndsWith("|Error|General|1|0||error " & strMarker, objLines(2))
    End Sub

End Class

Public Class ModelBaseTests

    ''' <summary>
    ''' A model with a plain string field and a list, so CancelEdit is checked for both a value and
    ''' the contents of a reference.
    ''' </summary>
    Private Class Routine
        Inherits SPEModelBase
        Public Name As String
        Public Steps As New List(Of String)
    End Class

    <Fact>
    Public Sub CancelEditRevertsTheFieldsToTheFirstSnapshotAndEndEditKeepsThem()
        Dim objRoutine As New Routine With {.Name = "A"}
        objRoutine.Steps.Add("measure")
        Dim objChanged As New List(Of String)
        AddHandler objRoutine.PropertyChanged, Sub(s As Object, e As PropertyChangedEventArgs) objChanged.Add(e.PropertyName)
        ' The edit starts from Name A and the single step measure.
        objRoutine.BeginEdit()
        objRoutine.Name = "B"
        objRoutine.Steps.Add("report")
        ' A second BeginEdit in the same edit must not take a new snapshot, because CancelEdit is
        ' expected to return to the state at the first call.
        objRoutine.BeginEdit()
        objRoutine.CancelEdit()
        Assert.Equal("A", objRoutine.Name)
        ' The list is expected back with only measure, although report was added to the same list
        ' object.
        Assert.Equal({"measure"}, objRoutine.Steps)
        Assert.False(objRoutine.IsEditing)
        ' CancelEdit is expected to raise PropertyChanged once with an empty name, meaning all
        ' properties; assigning the plain fields raises nothing.
        Assert.Equal({""}, objChanged)

        objRoutine.BeginEdit()
        objRoutine.Name = "C"
        ' After EndEdit there is no edit left to cancel, so the later CancelEdit leaves C in
        ' place.
        objRoutine.EndEdit()
        objRoutine.CancelEdit()
        Assert.Equal("C", objRoutine.Name)
    End Sub

End Class
