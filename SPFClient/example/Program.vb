Imports System.Configuration
Imports System.IO
Imports System.Xml
Imports SPF.Client
Imports SPF.Client.Administration
Imports SPF.Client.Forms
Imports SPF.Client.Forms.General
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Interface

''' <summary>
''' The SPF client library's jobs against a running SPF server (the stand-in in stubs/SPFServer):
''' log on through UserLogin after mending the server entry with ServerForm, query, create and
''' commit, upload and download a file, user preferences, change the password, and the message,
''' error and method-list dialogs. A timer stands in for the user: it fills in each form and
''' presses its buttons.
''' </summary>
Module Program

    ''' <summary>
    ''' Shared by every step; Main attaches the session to it after logon, and the forms opened
    ''' later are each constructed with this client.
    ''' </summary>
    Private ReadOnly mobjClient As New SPFWindowsClient With {.SPFConnection = New SPFConnection}
    ''' <summary>
    ''' Scratch folder under the temp directory; UploadAndDownload creates it and writes both the
    ''' source file and the download there.
    ''' </summary>
    Private ReadOnly mstrWork As String = Path.Combine(Path.GetTempPath(), "spfclient-example")

    ''' <summary>
    ''' Windows Forms dialogs are shown from this thread, and they expect a single-threaded
    ''' apartment.
    ''' </summary>
    <STAThread>
    Sub Main()
        Dim objSession As SPFSession = LogOn()
        mobjClient.SPFSession = objSession
        Console.WriteLine("== Query: machines named CMM*")
        ' The pattern "CMM*" matches names by prefix; each serial number is printed through its
        ' property object's string form.
        For Each objFound As IObject In objSession.GetObjectsByName("CMM*", "IMMSMachine")
            Console.WriteLine("  {0}, serial {1}", objFound.Name, objFound.Interfaces("IMMSMachine").Properties("RENVATECMachineSerialNumber"))
        Next
        CreateAndReadBack(objSession)
        UploadAndDownload(objSession)
        ' Preferences logs on again with the password "admin", so it must run before
        ' ChangePassword replaces that password.
        Preferences(objSession)
        ChangePassword(objSession)
        ShowMethods(objSession)
    End Sub

    ''' <summary>
    ''' The server list holds the stand-in with https, which it does not serve, so OK stays off;
    ''' the user opens Options, edits the entry with ServerForm (plain http, validated), then logs on.
    ''' </summary>
    Private Function LogOn() As SPFSession
        Console.WriteLine("== Log on")
        Dim objServers As SPFServerCollection = mobjClient.SPFConnection.Servers
        ' Host and directory come from the application's configuration; index 0 selects this entry
        ' when the list starts empty.
        objServers.Add("Plant server", ConfigurationManager.AppSettings("SPFServerHost"), ConfigurationManager.AppSettings("SPFServerDirectory"), True, True, True)
        objServers.SelectedIndex = 0
        ' Registered before ShowDialog at the end because ShowDialog blocks; the timer still ticks
        ' inside the modal loop and fills in the form.
        WhenShown(Of UserLogin)(
            Sub(objLogOn)
                Console.WriteLine("  UserLogin: server '{0}', OK enabled {1}", objLogOn.Hostname, Find(Of Button)(objLogOn, "cmdOK").Enabled)
                ' Options must be pressed before Edit, which is pressed below.
                Press(objLogOn, "cmdOptions")
                ' Registered before pressing cmdEdit so the ServerForm that Edit opens is caught
                ' once it shows.
                WhenShown(Of ServerForm)(
                    Sub(objEdit)
                        Console.WriteLine("  ServerForm '{0}': {1}/{2}, SSL {3}; SSL cleared", objEdit.Text, objEdit.WebHost, objEdit.WebDirectory, objEdit.SSL)
                        objEdit.SSL = False
                        ' Validate shows a message only when the server answers; Mono's message box keeps its text in msgbox_text.
                        Dim strShown As String = "none, the server was not validated"
                        WhenShown(Of Form)(
                            Sub(objMessage)
                                ' Reads the message text from a non-public instance field of the
                                ' message box.
                                strShown = CStr(objMessage.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(objMessage))
                                Press(objMessage, "OK")
                            End Sub)
                        Press(objEdit, "cmdValidate")
                        Console.WriteLine("  MessageDialog after Validate: " & strShown)
                        ' Closing ServerForm returns control to UserLogin, whose OK state is
                        ' printed again to show the effect of the edit.
                        Press(objEdit, "cmdOK")
                    End Sub)
                Press(objLogOn, "cmdEdit")
                Console.WriteLine("  UserLogin: server {0}, OK enabled {1}", objServers.SelectedServer.StartURL, Find(Of Button)(objLogOn, "cmdOK").Enabled)
                objLogOn.Username = "admin"
                objLogOn.Password = "admin"
                ' This OK is what makes ShowDialog below return DialogResult.OK; any other result
                ' aborts the program.
                Press(objLogOn, "cmdOK")
            End Sub)
        Using objLogOn As New UserLogin(mobjClient)
            If objLogOn.ShowDialog() <> DialogResult.OK Then Throw New InvalidOperationException("Log on cancelled.")
            ' The credentials are read back from the form, so they are the ones the timer typed
            ' in.
            Dim objSession As SPFSession = mobjClient.SPFConnection.Login(objLogOn.Username, objLogOn.Password, "", "", "", "", True, "", "false")
            Console.WriteLine("  logged on as {0}, session {1}, roles {2}", objSession.User.SPFLoginName, objSession.SessionID,
                              String.Join(", ", objSession.RoleCollection.Cast(Of IObject).Select(Function(r) r.Name)))
            Return objSession
        End Using
    End Function

    Private Sub CreateAndReadBack(ByVal pobjSession As SPFSession)
        Console.WriteLine("== Create, commit and read back")
        Dim objMachine As IObject = pobjSession.ClientSchema("RENVATECMachine").Instantiate(True)
        objMachine.Name = "CMM-10"
        objMachine.Description = "New bridge CMM"
        objMachine.Interfaces("IMMSMachine").Properties("RENVATECMachineSerialNumber").SetValue("SN-1010")
        ' The OBID printed next is read after Commit, so it is the value the server assigned.
        objMachine.Commit()
        Console.WriteLine("  committed {0}: OBID {1} from the server", objMachine.Name, objMachine.OBID)
        ' A search by the exact name confirms that the committed values reached the server.
        For Each objBack As IObject In pobjSession.GetObjectsByName("CMM-10", "IMMSMachine")
            Console.WriteLine("  read back: {0} '{1}', serial {2}", objBack.Name, objBack.Description, objBack.Interfaces("IMMSMachine").Properties("RENVATECMachineSerialNumber"))
        Next
    End Sub

    Private Sub UploadAndDownload(ByVal pobjSession As SPFSession)
        Console.WriteLine("== File upload and download")
        Dim strSource As String = Path.Combine(mstrWork, "probe.prg")
        ' Does nothing if the folder already exists, so repeated runs reuse it.
        Directory.CreateDirectory(mstrWork)
        File.WriteAllText(strSource, "MOVE X5 Y5" & vbLf & "MEASURE PLANE" & vbLf)
        Dim objFileObject As IObject = pobjSession.ClientSchema("RENVATECFile").Instantiate(True)
        objFileObject.Name = "probe.prg"
        Dim objFile As ISPFFile = objFileObject.Interfaces("ISPFFile")
        ' The file info must be set before the upload, and the upload must precede the commit of
        ' the object that describes the file.
        objFile.SetFileInfo(New FileInfo(strSource))
        objFile.UploadToSPFServer()
        objFileObject.Commit()
        Console.WriteLine("  uploaded and committed {0} (OBID {1})", objFileObject.Name, objFileObject.OBID)
        ' Download returns the path of the written copy; line feeds are shown as " | " to keep the
        ' output on one line.
        Dim strDownloaded As String = objFile.Download(Path.Combine(mstrWork, "download"))
        Console.WriteLine("  downloaded {0}: {1}", strDownloaded, File.ReadAllText(strDownloaded).Replace(vbLf, " | "))
    End Sub

    Private Sub Preferences(ByVal pobjSession As SPFSession)
        Console.WriteLine("== User preferences")
        Dim objDoc As New XmlDocument
        objDoc.LoadXml("<MachineList Columns=""Name,RENVATECMachineSerialNumber"" SortBy=""Name""/>")
        ' Saving persists the preference, and the fresh logon reads it back by its element name,
        ' MachineList.
        pobjSession.UpdateUserPreferences(objDoc.DocumentElement)
        pobjSession.SaveUserPreferences()
        Dim objNext As SPFSession = mobjClient.SPFConnection.Login("admin", "admin", "", "", "", "", True, "", "false")
        Console.WriteLine("  saved; read at the next logon: " & objNext.GetUserPreference("MachineList").OuterXml)
    End Sub

    ''' <summary>ChangePasswd checks the old password and the repeated new one; the server then takes the new one.</summary>
    Private Sub ChangePassword(ByVal pobjSession As SPFSession)
        Console.WriteLine("== Change password")
        WhenShown(Of ChangePasswd)(
            Sub(objForm)
                Find(Of TextBox)(objForm, "txtOldPasswd").Text = "admin"
                Find(Of TextBox)(objForm, "txtPasswd").Text = "admin-2"
                ' The repeated new password must match the first entry for the form to accept it.
                Find(Of TextBox)(objForm, "txtPasswdc").Text = "admin-2"
                Press(objForm, "cmdOK")
            End Sub)
        Using objForm As New ChangePasswd(mobjClient, "ChangeUserPassword")
            If objForm.ShowDialog() <> DialogResult.OK Then Throw New InvalidOperationException("Password change cancelled.")
            ' The server receives the new password from the form; the old one was checked only by
            ' the form.
            pobjSession.User.ChangeUserPassword(objForm.Password)
        End Using
        Console.WriteLine("  changed; logon with the new password: session " & mobjClient.SPFConnection.Login("admin", "admin-2", "", "", "", "", True, "", "false").SessionID)
        Try
            ' The old password should now be refused; the resulting exception is displayed through
            ' ExceptionDialog, whose handler is registered before ShowException opens it.
            mobjClient.SPFConnection.Login("admin", "admin", "", "", "", "", True, "", "false")
        Catch ex As Exception
            WhenShown(Of ExceptionDialog)(
                Sub(objDialog)
                    Console.WriteLine("  ExceptionDialog '{0}': {1}", objDialog.Text, Find(Of Label)(objDialog, "lblOuterExceptionMessage").Text)
                    Press(objDialog, "cmdOk")
                End Sub)
            ExceptionDialog.ShowException(ex, mobjClient)
        End Try
    End Sub

    Private Sub ShowMethods(ByVal pobjSession As SPFSession)
        Console.WriteLine("== MethodList")
        Dim objMethods As New ObjectDictionary(pobjSession)
        Dim objDoc As New XmlDocument
        For Each strName As String In {"EditMachine", "RelocateMachine", "CalibrateMachine"}
            ' The document is reloaded on each pass, and each method uses its name as its OBID,
            ' UID and Name.
            objDoc.LoadXml("<SPFMethod><IObject OBID=""" & strName & """ UID=""" & strName & """ Name=""" & strName & """ TerminationDate=""""/><ISPFMethod/></SPFMethod>")
            objMethods.Add(pobjSession.InstantiateObject(objDoc.DocumentElement))
        Next
        WhenShown(Of MethodList)(
            Sub(objForm)
                Dim lvwMethods As ListView = Find(Of ListView)(objForm, "ListView1")
                Console.WriteLine("  listed: " & String.Join(", ", lvwMethods.Items.Cast(Of ListViewItem).Select(Function(i) i.Text)))
                ' Selects the second listed item, which is RelocateMachine when the list keeps the
                ' order of insertion.
                lvwMethods.Items(1).Selected = True
                lvwMethods.Items(1).Focused = True
                Press(objForm, "cmdOK")
            End Sub)
        Using objForm As New MethodList(mobjClient)
            objForm.DisplayData(objMethods)
            ' Prints the dialog result and the name of the method chosen through the selection
            ' above.
            Console.WriteLine("  {0}; chosen: {1}", objForm.ShowDialog(), objForm.SelectedMethod.IObject.Name)
        End Using
    End Sub

    ''' <summary>
    ''' Stands in for the user: once a form of type T is open on top, runs pobjAction on it once. A
    ''' message box is a Form of System.Windows.Forms itself (as under Mono).
    ''' </summary>
    Private Sub WhenShown(Of T As Form)(ByVal pobjAction As Action(Of T))
        ' Each tick checks the top form; ticks arrive through whatever message loop is running,
        ' including a modal dialog's.
        Dim objTimer As New Timer With {.Interval = 300}
        AddHandler objTimer.Tick,
            Sub()
                ' The last open form is taken to be the one on top.
                Dim objForm As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault()
                If Not TypeOf objForm Is T OrElse Not objForm.Visible Then Return
                ' When T is Form itself, any form would match, so only forms whose class belongs
                ' to Windows Forms are accepted, such as a message box, and the program's own
                ' dialogs are skipped.
                If GetType(T) Is GetType(Form) AndAlso objForm.GetType().Assembly IsNot GetType(Form).Assembly Then Return
                ' Disposed before the action runs, so the action runs once even if it opens
                ' another modal dialog that keeps the message loop going.
                objTimer.Dispose()
                pobjAction(CType(objForm, T))
            End Sub
        objTimer.Start()
    End Sub

    Private Function Find(Of T As Control)(ByVal pobjForm As Form, ByVal pstrName As String) As T
        ' Searches nested containers too; returns Nothing when no control of type T has that name.
        Return pobjForm.Controls.Find(pstrName, True).OfType(Of T)().FirstOrDefault()
    End Function

    ''' <summary>Presses the button of that name, or (in a message box) of that text.</summary>
    Private Sub Press(ByVal pobjForm As Form, ByVal pstrName As String)
        ' Falls back to matching the button's text; First throws if no button matches either way.
        Dim objButton As Button = If(Find(Of Button)(pobjForm, pstrName), AllControls(pobjForm).OfType(Of Button)().First(Function(b) b.Text = pstrName))
        objButton.PerformClick()
    End Sub

    Private Function AllControls(ByVal pobjParent As Control) As IEnumerable(Of Control)
        ' Depth-first: each control is followed by all of its descendants before its next sibling.
        Return pobjParent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

End Module
