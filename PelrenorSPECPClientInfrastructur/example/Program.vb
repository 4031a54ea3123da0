Imports System.ComponentModel.Composition.Hosting
Imports System.IO
Imports System.Windows.Forms
Imports System.Windows.Threading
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
''' The infrastructure library's jobs that need no WPF at run time: the message bar, the open, save
''' and browse-folder dialogs, the configuration service, an exception turned into XML and the
''' logger. The services come from MEF, as in a client application.
''' </summary>
Module Program

    ''' <summary>
    ''' Builds a fresh container on each call. MEF shares parts within one container, so each call
    ''' yields new service instances, and ShowConfiguration relies on that to read saved settings
    ''' back as a later start would. HostSettings is listed so its ISettingsWrapper export is in the
    ''' catalog.
    ''' </summary>
    Private Function NewContainer() As CompositionContainer
        Return New CompositionContainer(New TypeCatalog(GetType(SPEMessageBarService), GetType(SPEOpenDialogService),
            GetType(SPESaveDialogService), GetType(SPEBrowseFolderDialogService), GetType(SPEConfigurationService), GetType(HostSettings)))
    End Function

    ''' <summary>
    ''' The Windows Forms dialogs and the WPF dispatcher used below both need a single-threaded
    ''' apartment.
    ''' </summary>
    <STAThread>
    Sub Main()
        ' The log file (see App.config) is written next to the program.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' The steps run in this order, and each prints its own section header. The message bar
        ' step pumps the dispatcher for about 8 s before the dialogs open.
        Dim objContainer As CompositionContainer = NewContainer()
        ShowMessageBar(objContainer.GetExportedValue(Of ISPEMessageBarService)())
        ShowDialogs(objContainer)
        ShowConfiguration(objContainer.GetExportedValue(Of ISPEConfigurationService)())
        ShowExceptionXml()
        WriteLog()
    End Sub

    Private Sub ShowMessageBar(pobjBar As ISPEMessageBarService)
        Console.WriteLine("== Message bar")
        pobjBar.ShowInformation("Measurement routines loaded.")
        pobjBar.ShowWarning("Machine M-12 is due for calibration.", "Calibration task 7 is overdue.")
        ' The returned item keeps this action and its argument array. The retry line is printed
        ' when the item's action is invoked further down, with parrArgs(0) set to "Plant server".
        Dim objError As SPEMessageBarItem = pobjBar.ShowError("The server did not answer.",
            Sub(parrArgs) Console.WriteLine("  retrying " & parrArgs(0)), New Object() {"Plant server"})
        ' Handlers are attached before ShowSuccess, so any RequestBringToFront that the bar raises
        ' for these items is printed.
        Dim objSaved As New List(Of ISPEMessageBarItem) From {New SPEMessageBarItem("Routine 42 saved."), New SPEMessageBarItem("Routine 43 saved.")}
        For Each objItem As SPEMessageBarItem In objSaved
            AddHandler objItem.RequestBringToFront, Sub(sender) Console.WriteLine("  in front: " & sender.Message)
        Next
        pobjBar.ShowSuccess(objSaved, SPEMessageBarActivate.Last)
        Report(pobjBar)
        ' What a message bar view does when the user picks the error's action.
        objError.OnSelectedAction.Invoke(objError.CallbackParameter)

        Console.WriteLine("  (the dispatcher runs for 8 s; success messages clear themselves after 7 s)")
        ' A nested dispatcher frame keeps this thread's dispatcher running so that dispatcher
        ' timers started by the bar can fire. The 8 s timer's tick sets Continue to False, which
        ' makes PushFrame return.
        Dim objFrame As New DispatcherFrame()
        Dim objTimer As New DispatcherTimer(TimeSpan.FromSeconds(8), DispatcherPriority.Normal, Sub(s, e) objFrame.Continue = False, Dispatcher.CurrentDispatcher)
        objTimer.Start()
        Dispatcher.PushFrame(objFrame)
        objTimer.Stop()
        Report(pobjBar)
        ' Counts are printed before and after Close, so the console shows what Close leaves in
        ' each list.
        pobjBar.Close()
        Report(pobjBar)
    End Sub

    Private Sub Report(pobjBar As ISPEMessageBarService)
        Console.WriteLine("  information {0}, warning {1}, error {2}, success {3}", pobjBar.InformationMessages.Count,
                          pobjBar.WarningMessages.Count, pobjBar.ErrorMessages.Count, pobjBar.SuccessMessages.Count)
    End Sub

    Private Sub ShowDialogs(pobjContainer As CompositionContainer)
        Console.WriteLine("== Dialogs")
        Dim objOpen As ISPEOpenDialogService = pobjContainer.GetExportedValue(Of ISPEOpenDialogService)()
        objOpen.Directory = AppDomain.CurrentDomain.BaseDirectory
        ' Preselects the name of this program's configuration file, in the program folder set just
        ' above.
        objOpen.FileName = Path.GetFileName(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        objOpen.Filter = "Configuration files|*.config|All files|*.*"
        ' Arms the timer before the blocking Browse call; its click on the accept button lets
        ' Browse return, and the chosen path is printed afterwards.
        AcceptNextDialog()
        Console.WriteLine("  open: {0} {1}", objOpen.Browse(), objOpen.FileName)

        Dim objSave As ISPEBaseDialogService = pobjContainer.GetExportedValue(Of ISPESaveDialogService)()
        objSave.Directory = Path.GetTempPath()
        ' A fresh GUID in "N" format (32 hex digits, no dashes) makes the name new on each run, so
        ' it does not match a file left by an earlier run.
        objSave.FileName = "routine-" & Guid.NewGuid().ToString("N") & ".xml"
        objSave.DefaultExt = "xml"
        objSave.Filter = "XML files|*.xml"
        AcceptNextDialog()
        Console.WriteLine("  save: {0} {1}", objSave.Browse(), objSave.FileName)

        Dim objFolder As ISPEBaseDialogService = pobjContainer.GetExportedValue(Of ISPEBrowseFolderDialogService)()
        ' Only the trailing separator is removed, so /tmp/ becomes /tmp.
        objFolder.Directory = Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar)
        AcceptNextDialog()
        Console.WriteLine("  folder: {0} {1}", objFolder.Browse(), objFolder.Directory)
    End Sub

    ''' <summary>
    ''' Stands in for the user: once the next dialog is open, presses its accept button. This works
    ''' where the dialogs are Windows Forms forms, as under Mono.
    ''' </summary>
    Private Sub AcceptNextDialog()
        ' A Windows Forms timer ticks on this thread's message loop, which the modal dialog keeps
        ' running while Browse blocks. It polls every second until an accept button shows up.
        Dim objTimer As New Timer() With {.Interval = 1000}
        AddHandler objTimer.Tick,
            Sub()
                ' The most recently opened form is taken to be the dialog.
                Dim objForm As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault()
                Dim objButton As Button = If(objForm Is Nothing, Nothing, FindButton(objForm))
                ' If there is no form or no accept button yet, the timer is kept and the check
                ' runs again on the next tick.
                If objButton Is Nothing Then Return
                ' Disposed before the click, so this timer stops and cannot click a later dialog.
                objTimer.Dispose()
                objButton.PerformClick()
            End Sub
        objTimer.Start()
    End Sub

    ''' <summary>
    ''' A depth-first search through the control tree for a Button whose text is exactly Open, Save
    ''' or OK. The first match in Controls order wins, and Nothing comes back when there is none.
    ''' </summary>
    Private Function FindButton(pobjParent As Control) As Button
        For Each objControl As Control In pobjParent.Controls
            If TypeOf objControl Is Button AndAlso {"Open", "Save", "OK"}.Contains(objControl.Text) Then Return DirectCast(objControl, Button)
            Dim objFound As Button = FindButton(objControl)
            If objFound IsNot Nothing Then Return objFound
        Next
        Return Nothing
    End Function

    Private Sub ShowConfiguration(pobjConfig As ISPEConfigurationService)
        Console.WriteLine("== Configuration")
        For Each objServer As SPFServer In pobjConfig.Servers
            Console.WriteLine("  server {0}: {1} (editable {2})", objServer.Name, objServer.StartURL, objServer.Editable)
        Next
        Console.WriteLine("  request timeout {0} ms, images in '{1}'", pobjConfig.GetRequestTimoutMilliseconds(), pobjConfig.GetImagesDirectory())

        ' A user adds a server: it becomes the selected one, and the list goes to the user settings.
        If Not pobjConfig.Servers.Any(Function(s) s.Name = "Test server") Then
            ' The new server copies the first server's web host, so Servers must not be empty
            ' here. The Any check keeps a rerun, which sees the saved list, from adding a second
            ' Test server.
            pobjConfig.Servers.Add(New SPFServer("Test server", pobjConfig.Servers(0).WebHost, "SPFTest", True, True, False))
        End If
        ' The server is looked up by name rather than taken from the new object, so the selection
        ' also works on a rerun where it came from the saved list.
        pobjConfig.UpdateConfigFileSelectedServer(pobjConfig.Servers.First(Function(s) s.Name = "Test server"))
        pobjConfig.SetLocalUserSetting("LastFactory", "Plant 1")
        pobjConfig.SetProductTheme("Shadow")

        ' At the next start, a new service reads them back.
        Dim objNext As ISPEConfigurationService = NewContainer().GetExportedValue(Of ISPEConfigurationService)()
        ' A service from the second container holds none of the first service's in-memory state,
        ' so what it prints comes from the settings store. Editable servers get the "(editable)"
        ' suffix.
        Console.WriteLine("  next start: servers {0}; selected '{1}'; last factory '{2}'; theme '{3}'",
                          String.Join(", ", objNext.Servers.Select(Function(s) s.Name & If(s.Editable, " (editable)", ""))),
                          objNext.SelectedServer, objNext.GetLocalUserSetting("LastFactory"), objNext.GetProductTheme())
    End Sub

    ''' <summary>
    ''' Builds a two-level chain, an InvalidOperationException wrapping the FormatException from
    ''' Parse, so ExceptionsMachine receives an exception with an inner one.
    ''' </summary>
    Private Sub ShowExceptionXml()
        Console.WriteLine("== Exception as XML")
        Try
            Try
                Integer.Parse("routine 42")
            Catch exc As FormatException
                Throw New InvalidOperationException("Routine 42 could not be read.", exc)
            End Try
        Catch exc As Exception
            Dim objMachine As New ExceptionsMachine(exc)
            Console.WriteLine("  innermost message: " & objMachine.InnerException)
            ' The XML is parsed again into an XDocument, whose ToString prints it indented.
            Console.WriteLine(Xml.Linq.XDocument.Parse(objMachine.ExceptionsXML.OuterXml).ToString())
        End Try
    End Sub

    Private Sub WriteLog()
        Console.WriteLine("== Logger")
        ' The relative name is resolved against the current directory, which Main set to the
        ' program folder.
        Dim strLog As String = Path.GetFullPath("infrastructure-example.log")
        ' Remembers the current length so that only this run's lines are echoed; a missing file
        ' counts as length 0.
        Dim lngStart As Long = If(File.Exists(strLog), New FileInfo(strLog).Length, 0)
        Dim objLogger As New SPELogger()
        objLogger.Info("Example started.")
        objLogger.Warning("Calibration is due.")
        objLogger.Verbose("Not written: the General category lets Information and above through.")
        objLogger.Exception(New TimeoutException("The server did not answer."))
        Using objReader As New StreamReader(strLog)
            ' Seeking past the earlier content prints just what the four calls above appended,
            ' provided the logger has written them to the file by this point.
            objReader.BaseStream.Seek(lngStart, SeekOrigin.Begin)
            Console.Write(objReader.ReadToEnd())
        End Using
        Console.WriteLine("  (written to {0})", strLog)
    End Sub

End Module
