Imports SPF.Client.Forms
Imports SPF.Utilities
Imports SPF.Client.Resources


''' <summary>Dialog used to present all SPFExceptions</summary>
Partial Public Class ExceptionDialog
    Inherits System.Windows.Forms.Form

    Private mobjSPFImageList As SPFImageList
    Private Shared mobjExceptionDialog As ExceptionDialog
    Private mobjSizeExpanded As Size
    Private mobjSizeNormal As Size
    Private mobjSession As Administration.SPFSession
    Private mstrPathToErrorFile As String

    ''' <summary>
    ''' The constructors are private, so dialogs are created only through ShowException.
    ''' </summary>
    Private Sub New(ByVal pobjExceptions As ArrayList, ByRef pobjWindowsClient As SPFWindowsClient, ByVal pstrPathToErrorFile As String, ByVal pblnDontShowMoreInformation As Boolean, ByVal pintDialogMessage As Integer)

        Me.New(pobjExceptions, pobjWindowsClient, pstrPathToErrorFile, pblnDontShowMoreInformation, pintDialogMessage, Nothing)

    End Sub
    Private Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Initialize sets properties on the form's controls, so it runs only after the
    ''' parameterless constructor.
    ''' </summary>
    Private Sub New(ByVal pobjExceptions As ArrayList, ByRef pobjWindowsClient As SPFWindowsClient, ByVal pstrPathToErrorFile As String, ByVal pblnDontShowMoreInformation As Boolean, ByVal pintDialogMessage As Integer, ByVal pstrParamArray() As String)

        Me.New()
        Initialize(pobjExceptions, pobjWindowsClient, pstrPathToErrorFile, pblnDontShowMoreInformation, pintDialogMessage, pstrParamArray)
    End Sub

    Private Sub Initialize(ByVal pobjExceptions As ArrayList, ByRef pobjWindowsClient As SPFWindowsClient, ByVal pstrPathToErrorFile As String, ByVal pblnDontShowMoreInformation As Boolean, ByVal pintDialogMessage As Integer, ByVal pstrParamArray() As String)

        Me.Text = SPFResources.GetString(8832)
        cmdOk.Text = SPFResources.GetString(9649)
        cmdSave.Text = SPFResources.GetStringWithElipses(7046)
        cmdShowErrorInBrowser.Text = SPFResources.GetString(9394)
        chkShowMoreInfo.Text = SPFResources.GetString(7224)

        ' Without a client there is no session and no image list. The save dialog then starts
        ' in the current directory, the XML gets empty WebHost and WebDir, and stack and
        ' exception nodes get no icons.
        If Not pobjWindowsClient Is Nothing Then
            mobjSession = pobjWindowsClient.SPFSession
            mobjSPFImageList = pobjWindowsClient.ImageList

            If Not mobjSPFImageList Is Nothing Then
                tvwExceptions.ImageList = mobjSPFImageList.ImageList(SPFImageList.IconSize.SMALL)
            End If

        End If

        Dim objException As Exception
        Dim objLastNode As TreeNode
        tvwExceptions.Nodes.Clear()

        objException = Nothing

        ' objException is declared outside the loop, so afterwards it still holds the last
        ' exception in the list. The LoadException test below uses that one.
        For Each objException In pobjExceptions

            objLastNode = Nothing

            ' A single exception puts its frames straight at the tree root. With several, each
            ' gets a root node titled with its message, and its frames go under that node.
            If pobjExceptions.Count > 1 Then
                objLastNode = tvwExceptions.Nodes.Add(objException.Message)
            End If

            ' This is overwritten on each pass, so the label ends with the innermost message
            ' of the last exception in the list.
            lblOuterExceptionMessage.Text = AddExceptions(objException, objLastNode)


            ' Setting SelectedNode raises AfterSelect, which fills lvwDetail for the first
            ' root node.
            If tvwExceptions.Nodes.Count <> 0 Then
                tvwExceptions.SelectedNode = tvwExceptions.Nodes(0)
            End If

        Next

        ' The panel opens by default only when the last exception is a LoadException; TypeOf
        ' also matches subclasses. pblnDontShowMoreInformation overrides both.
        If pblnDontShowMoreInformation = True Then
            Me.ShowMoreInfomation = False
        ElseIf TypeOf (objException) Is LoadException Then
            Me.ShowMoreInfomation = True
        Else
            Me.ShowMoreInfomation = False
        End If

        ' A Nothing string compares equal to "" in VB, so a missing path also hides the
        ' button.
        If pstrPathToErrorFile <> "" Then
            Me.mstrPathToErrorFile = pstrPathToErrorFile
            cmdShowErrorInBrowser.Visible = True
        Else
            pstrPathToErrorFile = ""
            cmdShowErrorInBrowser.Visible = False
        End If

        ' show a dialog message if the client requested us to
        ' at this point it is important to think about the translation for
        ' this dialog error.  Any dialog messages that are passed here need to
        ' be in the SharedStrings resource file and the local resource file.
        ' otherwise it may not show if the resource is not translated on
        ' the client's machine.  This is why there is a duplicate set of strings
        ' in the resource file right now, as a quick fix.
        If pintDialogMessage > 0 Then
            ' A positive pintDialogMessage replaces the exception text in the label with that
            ' resource string. Zero keeps the innermost message.
            If Not pstrParamArray Is Nothing Then
                lblOuterExceptionMessage.Text = SPFResources.GetStringWithParameters(pintDialogMessage, pstrParamArray)
            Else
                lblOuterExceptionMessage.Text = SPFResources.GetString(pintDialogMessage)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Click fires after the check box has toggled Checked, so the new state is read here.
    ''' </summary>
    Private Sub chkShowMoreInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowMoreInfo.Click

        Me.ShowMoreInfomation = chkShowMoreInfo.Checked

    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Me.Close()
    End Sub

    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSave.Click

        Dim objStreamWriter As System.IO.StreamWriter

        'Show SaveFileDialog control.
        Dim objSaveFileDialog As New SaveFileDialog

        Cursor.Current = Cursors.WaitCursor

        objSaveFileDialog.Filter = "XML Document(*.xml)|*.xml"
        objSaveFileDialog.Title = SPFResources.GetString(8124)

        If Not mobjSession Is Nothing Then
            objSaveFileDialog.InitialDirectory = mobjSession.SPFConnection.DebugLogDirectory
        Else
            objSaveFileDialog.InitialDirectory = Environment.CurrentDirectory.ToString
        End If

        objSaveFileDialog.CheckPathExists = True

        objSaveFileDialog.AddExtension = True
        objSaveFileDialog.OverwritePrompt = True

        If objSaveFileDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then

            If objSaveFileDialog.FileName = "" Then

                Forms.MessageDialog.Show(1012, True, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                ' False overwrites an existing file; the save dialog has already asked about
                ' overwriting. The document has no XML declaration node, so the file starts
                ' with the SPFErrors element.
                objStreamWriter = New System.IO.StreamWriter(objSaveFileDialog.FileName, False)
                Try
                    objStreamWriter.Write(ConvertExceptionsToXML.OuterXml.ToString)
                    objStreamWriter.Flush()
                Finally
                    objStreamWriter.Close()
                End Try

                ' Yes opens the saved file in the program associated with its extension. The
                ' default button is No.
                If Forms.MessageDialog.Show(6784, True, MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button2, MessageBoxOptions.DefaultDesktopOnly, objSaveFileDialog.FileName) = DialogResult.Yes Then
                    System.Diagnostics.Process.Start(objSaveFileDialog.FileName)
                End If

            End If

        End If

        ' The designer gives cmdSave DialogResult.Cancel, and the button sets the form's
        ' result before this handler runs, which would end ShowDialog. Resetting it to None
        ' keeps the dialog open after saving. mobjExceptionDialog is the instance most
        ' recently created by ShowException.
        mobjExceptionDialog.DialogResult = Windows.Forms.DialogResult.None

    End Sub

    Private Sub tvwExceptions_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwExceptions.AfterSelect

        ' Tags are matched by exact type. Nodes without a tag, such as the per-exception roots
        ' added in Initialize, leave the detail list as it was.
        If Not tvwExceptions.SelectedNode.Tag Is Nothing Then

            If tvwExceptions.SelectedNode.Tag.GetType.Equals(GetType(SPFItemStack)) Then
                CType(tvwExceptions.SelectedNode.Tag, SPFItemStack).ConvertToListView(lvwDetail)
            ElseIf tvwExceptions.SelectedNode.Tag.GetType.Equals(GetType(SPFItemException)) Then
                CType(tvwExceptions.SelectedNode.Tag, SPFItemException).ConvertToListView(lvwDetail)
            End If

        End If

    End Sub

    Private Sub cmdShowErrorInBrowser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShowErrorInBrowser.Click

        ' Process.Start with a file path opens it in its associated program.
        If mstrPathToErrorFile <> "" Then System.Diagnostics.Process.Start(mstrPathToErrorFile)

        ' As in cmdSave_Click, cmdShowErrorInBrowser carries DialogResult.Cancel in the
        ' designer. The result is put back to None so the dialog stays open once the file has
        ' been launched.
        mobjExceptionDialog.DialogResult = Windows.Forms.DialogResult.None

    End Sub

    ''' <summary>Gets/Set whether or not to show the more information panel</summary>
    ''' <value>True/False</value>
    ''' <returns>True/False</returns>
    Public Property ShowMoreInfomation() As Boolean
        Get
            Return pnlMoreInformation.Visible
        End Get
        Set(ByVal value As Boolean)
            ' The panel, size and border changes sit between the two LockWindowUpdate calls.
            ' New layout steps belong inside that pair.
            FormUtilities.LockWindowUpdate(Me, True)

            pnlMoreInformation.Visible = value

            If value Then
                Me.Size = mobjSizeExpanded
                Me.FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow
                ' Centering uses the current size, so it comes after the size change.
                Me.CenterToScreen()
            Else
                Me.Size = mobjSizeNormal
                Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
                Me.CenterToScreen()
            End If

            FormUtilities.LockWindowUpdate(Me, False)

        End Set
    End Property

    ''' <summary>Shows the dialog with a single exception</summary>
    ''' <param name="pobjException">an SPFException passed back from the server</param>
    ''' <param name="pobjWindowsClient">a reference to the Windows client</param>
    ''' <returns>DialogResult</returns>
    Public Shared Function ShowException(ByVal pobjException As Exception, ByVal pobjWindowsClient As SPFWindowsClient) As Windows.Forms.DialogResult

        Return ShowException(pobjException, pobjWindowsClient, "")

    End Function

    ''' <summary>Shows the dialog with a single exception</summary>
    ''' <param name="pobjException">an SPFException passed back from the server</param>
    ''' <param name="pobjWindowsClient">a reference to the Windows client</param>
    ''' <param name="pstrFileToShow">a complete path to the debug log file</param>
    ''' <returns>DialogResult</returns>
    Public Shared Function ShowException(ByVal pobjException As Exception, ByVal pobjWindowsClient As SPFWindowsClient, ByVal pstrFileToShow As String) As Windows.Forms.DialogResult

        Return ShowException(pobjException, pobjWindowsClient, pstrFileToShow, False)

    End Function

    ''' <summary>Shows the dialog with a single exception</summary>
    ''' <param name="pobjException">an SPFException passed back from the server</param>
    ''' <param name="pobjWindowsClient">a reference to the Windows client</param>
    ''' <param name="pstrFileToShow">a complete path to the debug log file</param>
    ''' <param name="pblnDontShowMoreInformation">true to hide the more information pane</param>
    ''' <returns>DialogResult</returns>
    Public Shared Function ShowException(ByVal pobjException As Exception, ByVal pobjWindowsClient As SPFWindowsClient, ByVal pstrFileToShow As String, ByVal pblnDontShowMoreInformation As Boolean) As Windows.Forms.DialogResult

        Return ShowException(pobjException, pobjWindowsClient, pstrFileToShow, pblnDontShowMoreInformation, 0)

    End Function

    ''' <summary>Shows the dialog with a single exception</summary>
    ''' <param name="pobjException">an SPFException passed back from the server</param>
    ''' <param name="pobjWindowsClient">a reference to the Windows client</param>
    ''' <param name="pstrFileToShow">a complete path to the debug log file</param>
    ''' <param name="pblnDontShowMoreInformation">true to hide the more information pane</param>
    ''' <param name="pintDialogMessage">a generic error resource id to show as the overall error message</param>
    ''' <returns>DialogResult</returns>
    Public Shared Function ShowException(ByVal pobjException As Exception, ByVal pobjWindowsClient As SPFWindowsClient, ByVal pstrFileToShow As String, ByVal pblnDontShowMoreInformation As Boolean, ByVal pintDialogMessage As Integer) As Windows.Forms.DialogResult

        Return ShowException(pobjException, pobjWindowsClient, pstrFileToShow, pblnDontShowMoreInformation, pintDialogMessage, Nothing)

    End Function

    ''' <summary>Shows the dialog with a single exception</summary>
    ''' <param name="pobjException">an SPFException passed back from the server</param>
    ''' <param name="pobjWindowsClient">a reference to the Windows client</param>
    ''' <param name="pstrFileToShow">a complete path to the debug log file</param>
    ''' <param name="pblnDontShowMoreInformation">true to hide the more information pane</param>
    ''' <param name="pintDialogMessage">a generic error resource id to show as the overall error message</param>
    ''' <param name="pstrDialogMessageParamArray">a string array of parameters to format into the generic error message</param>
    ''' <returns>DialogResult</returns>
    Public Shared Function ShowException(ByVal pobjException As Exception, ByVal pobjWindowsClient As SPFWindowsClient, ByVal pstrFileToShow As String, ByVal pblnDontShowMoreInformation As Boolean, ByVal pintDialogMessage As Integer, ByVal pstrDialogMessageParamArray() As String) As Windows.Forms.DialogResult

        ' A single exception is wrapped in a one-element list so it goes through the same
        ' informational check as the list overloads.
        Dim objExceptions As New ArrayList
        objExceptions.Add(pobjException)

        Return ShowException(objExceptions, pobjWindowsClient, pstrFileToShow, pblnDontShowMoreInformation, pintDialogMessage, pstrDialogMessageParamArray)

    End Function

    ''' <summary>Shows the dialog with a list of exceptions</summary>
    ''' <param name="pobjExceptions">an arraylist of exceptions</param>
    ''' <param name="pobjWindowsClient">a reference to the Windows client</param>
    ''' <param name="pstrFileToShow">a complete path to the debug log file</param>
    ''' <returns>DialogResult</returns>
    Public Shared Function ShowException(ByVal pobjExceptions As ArrayList, ByVal pobjWindowsClient As SPFWindowsClient, ByVal pstrFileToShow As String) As Windows.Forms.DialogResult

        Return ShowException(pobjExceptions, pobjWindowsClient, pstrFileToShow, False)

    End Function

    ''' <summary>Shows the dialog with a list of exceptions</summary>
    ''' <param name="pobjExceptions">an arraylist of exceptions</param>
    ''' <param name="pobjWindowsClient">a reference to the Windows client</param>
    ''' <param name="pstrFileToShow">a complete path to the debug log file</param>
    ''' <param name="pblnDontShowMoreInformation">true to hide the more information pane</param>
    ''' <returns>DialogResult</returns>
    Public Shared Function ShowException(ByVal pobjExceptions As ArrayList, ByVal pobjWindowsClient As SPFWindowsClient, ByVal pstrFileToShow As String, ByVal pblnDontShowMoreInformation As Boolean) As Windows.Forms.DialogResult

        Return ShowException(pobjExceptions, pobjWindowsClient, pstrFileToShow, pblnDontShowMoreInformation, 0)

    End Function

    ''' <summary>Shows the dialog with a list of exceptions</summary>
    ''' <param name="pobjExceptions">an arraylist of exceptions</param>
    ''' <param name="pobjWindowsClient">a reference to the Windows client</param>
    ''' <param name="pstrFileToShow">a complete path to the debug log file</param>
    ''' <param name="pblnDontShowMoreInformation">true to hide the more information pane</param>
    ''' <param name="pintDialogMessage">a generic error resource id to show as the overall error message</param>
    ''' <returns>DialogResult</returns>
    Public Shared Function ShowException(ByVal pobjExceptions As ArrayList, ByVal pobjWindowsClient As SPFWindowsClient, ByVal pstrFileToShow As String, ByVal pblnDontShowMoreInformation As Boolean, ByVal pintDialogMessage As Integer) As Windows.Forms.DialogResult

        Return ShowException(pobjExceptions, pobjWindowsClient, pstrFileToShow, pblnDontShowMoreInformation, pintDialogMessage, Nothing)

    End Function

    ''' <summary>Shows the dialog with a list of exceptions</summary>
    ''' <param name="pobjExceptions">an arraylist of exceptions</param>
    ''' <param name="pobjWindowsClient">a reference to the Windows client</param>
    ''' <param name="pstrFileToShow">a complete path to the debug log file</param>
    ''' <param name="pblnDontShowMoreInformation">true to hide the more information pane</param>
    ''' <param name="pintDialogMessage">a generic error resource id to show as the overall error message</param>
    ''' <param name="pstrDialogMessageParamArray">a string array of parameters to format into the generic error message</param>
    ''' <returns>DialogResult</returns>
    Public Shared Function ShowException(ByVal pobjExceptions As ArrayList, ByVal pobjWindowsClient As SPFWindowsClient, ByVal pstrFileToShow As String, ByVal pblnDontShowMoreInformation As Boolean, ByVal pintDialogMessage As Integer, ByVal pstrDialogMessageParamArray() As String) As Windows.Forms.DialogResult

        ' Only the first exception decides between the informational message box and the full
        ' dialog. With a message box the other exceptions are not shown. An empty list fails
        ' on this index.
        Dim objException As Exception
        objException = pobjExceptions(0)

        ' Informational codes skip this dialog and show a plain message box, whose result is
        ' returned instead.
        If IsServerInfoMessage(objException) Then
            ' IsServerInfoMessage is true only for these two exact types, so the cast in the
            ' Else branch meets nothing else.
            If GetInnerException(objException).GetType.Equals(GetType(LoadException)) Then
                Return ShowInfoDialog(CType(GetInnerException(objException), LoadException))
            Else
                Return ShowInfoDialog(CType(GetInnerException(objException), SPFServerException))
            End If
        ElseIf IsClientInfoMessage(objException) Then
            Return ShowInfoDialog(GetInnerException(objException))
        Else

            If Not pstrDialogMessageParamArray Is Nothing Then
                ' mobjExceptionDialog is shared and replaced on every call. The button
                ' handlers reset DialogResult through it, so they act on the most recently
                ' created dialog.
                mobjExceptionDialog = New ExceptionDialog(pobjExceptions, pobjWindowsClient, pstrFileToShow, pblnDontShowMoreInformation, pintDialogMessage, pstrDialogMessageParamArray)
            Else
                mobjExceptionDialog = New ExceptionDialog(pobjExceptions, pobjWindowsClient, pstrFileToShow, pblnDontShowMoreInformation, pintDialogMessage)
            End If

            ' cmdOk carries DialogResult.OK in the designer, so closing through it returns OK
            ' here.
            Return mobjExceptionDialog.ShowDialog()

        End If


    End Function

    Private Function AddExceptions(ByRef pobjException As Exception, ByVal pobjTreeNode As TreeNode) As String

        Dim objSPFItemStack As TreeNode = Nothing
        Dim objExceptionMessage As String = ""
        Dim blnHaveAlreadyAddedException As Boolean = False

        ' Nodes already under the parent mean an outer exception of the same chain was added
        ' by the calling level. The frames of this inner exception are then inserted from
        ' index 0 up instead of appended, so they come first. For example, outer frames A1, A2
        ' followed by inner frames B1, B2 give B1, B2, A1, A2.
        If Not pobjTreeNode Is Nothing Then
            If pobjTreeNode.Nodes.Count <> 0 Then
                blnHaveAlreadyAddedException = True
            End If
        Else
            If tvwExceptions.Nodes.Count <> 0 Then
                blnHaveAlreadyAddedException = True
            End If
        End If

        ' Check to see if the TYPE of this exception is a spfserverexception
        ' if it is then the exception is being thrown directly from the server.
        ' so we need to parse it by a string.  If we just go by a stack Trace 
        ' right now WCF in the middle flips our stack information.  Therefore,
        ' I have temporarily found a way to have the web service flip it right
        ' side up by parsing by a string
        If TypeOf pobjException Is SPFServerException Or TypeOf pobjException Is Server.SerializableException Then

            Dim strTraceStack() As String

            ' A server exception that was never thrown has no trace text and reads as empty.
            ' Splitting on both characters of NewLine leaves an empty entry between the two
            ' halves of each line break, and the blank check below skips these. Trim runs
            ' first, so entry 0 is never blank when the trace has text, and the exception is
            ' always attached to the first listed frame.
            strTraceStack = If(pobjException.StackTrace, "").Trim.Split(Environment.NewLine.ToCharArray)
            Dim i As Integer = 0
            Dim intInsertAt As Integer = 0

            ' An empty trace yields one placeholder frame that carries the exception, with
            ' "Unknown" as method name. i is still 0, so an insert puts it at the top. A
            ' whitespace-only trace passes this test but trims to nothing, so no node is added
            ' for it.
            If pobjException.StackTrace <> "" Then
                For i = 0 To strTraceStack.Length - 1
                    If strTraceStack(i) <> "" Then
                        If i = 0 Then
                            objSPFItemStack = New SPFItemStack(strTraceStack(i), pobjException).ConvertToTreeNode(mobjSPFImageList)
                        Else
                            objSPFItemStack = New SPFItemStack(strTraceStack(i), Nothing).ConvertToTreeNode(mobjSPFImageList)
                        End If

                        If Not pobjTreeNode Is Nothing Then
                            If blnHaveAlreadyAddedException Then
                                pobjTreeNode.Nodes.Insert(intInsertAt, objSPFItemStack)
                            Else
                                pobjTreeNode.Nodes.Add(objSPFItemStack)
                            End If
                        Else
                            If blnHaveAlreadyAddedException Then
                                tvwExceptions.Nodes.Insert(intInsertAt, objSPFItemStack)
                            Else
                                tvwExceptions.Nodes.Add(objSPFItemStack)
                            End If
                        End If
                        intInsertAt += 1

                    End If
                Next
            Else
                ' The text contains no "at ", so IndexOf gives -1 and Substring(2) drops just
                ' the two leading spaces, leaving "An error occured" as the location.
                objSPFItemStack = New SPFItemStack("  An error occured", pobjException, "Unknown").ConvertToTreeNode(mobjSPFImageList)

                If Not pobjTreeNode Is Nothing Then
                    If blnHaveAlreadyAddedException Then
                        pobjTreeNode.Nodes.Insert(i, objSPFItemStack)
                    Else
                        pobjTreeNode.Nodes.Add(objSPFItemStack)
                    End If
                Else
                    If blnHaveAlreadyAddedException Then
                        tvwExceptions.Nodes.Insert(i, objSPFItemStack)
                    Else
                        tvwExceptions.Nodes.Add(objSPFItemStack)
                    End If
                End If

            End If
        Else
            ' load exceptions
            Dim objStackTrace As New System.Diagnostics.StackTrace(pobjException, True)

            If objStackTrace.FrameCount > 0 Then

                Dim i As Integer = 0

                For i = 0 To objStackTrace.FrameCount - 1

                    If i = 0 Then
                        objSPFItemStack = New SPFItemStack(objStackTrace.GetFrame(i), pobjException).ConvertToTreeNode(mobjSPFImageList)
                    Else
                        objSPFItemStack = New SPFItemStack(objStackTrace.GetFrame(i), Nothing).ConvertToTreeNode(mobjSPFImageList)
                    End If

                    If Not pobjTreeNode Is Nothing Then
                        If blnHaveAlreadyAddedException Then
                            pobjTreeNode.Nodes.Insert(i, objSPFItemStack)
                        Else
                            pobjTreeNode.Nodes.Add(objSPFItemStack)
                        End If
                    Else
                        If blnHaveAlreadyAddedException Then
                            tvwExceptions.Nodes.Insert(i, objSPFItemStack)
                        Else
                            tvwExceptions.Nodes.Add(objSPFItemStack)
                        End If
                    End If

                Next

            Else
                ' Only an exception whose exact type is LoadException gets a node here, built
                ' from its own FileName and Procedure. Any other frameless exception adds
                ' nothing at this level. This node is always inserted at index 0.
                If pobjException.GetType.Equals(GetType(LoadException)) Then
                    objSPFItemStack = New SPFItemStack(CType(pobjException, LoadException)).ConvertToTreeNode(mobjSPFImageList)
                End If

                ' On this path objSPFItemStack starts as Nothing and is set only by the
                ' LoadException case above.
                If Not objSPFItemStack Is Nothing Then
                    If Not pobjTreeNode Is Nothing Then
                        pobjTreeNode.Nodes.Insert(0, objSPFItemStack)
                    Else
                        tvwExceptions.Nodes.Insert(0, objSPFItemStack)
                    End If
                End If

            End If
        End If

        ' The innermost message becomes the return value, so the label shows the deepest cause
        ' rather than the outer wrapper's text.
        If Not pobjException.InnerException Is Nothing Then
            objExceptionMessage = AddExceptions(pobjException.InnerException, pobjTreeNode)
        Else
            objExceptionMessage = pobjException.Message
        End If

        Return objExceptionMessage

    End Function

    Private Function ConvertExceptionsToXML() As System.Xml.XmlDocument

        Dim objXMLDoc As New System.Xml.XmlDocument()
        ' The root holds the entry assembly's full name and the selected server's WebHost and
        ' WebDir. The last two stay empty strings when there is no session.
        Dim objXMLElement As Xml.XmlElement = objXMLDoc.CreateElement("SPFErrors")
        Dim objAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
        Dim objSPFItemStack As SPFItemStack

        Dim strWebHost As String = ""
        Dim strWebDir As String = ""

        objXMLDoc.AppendChild(objXMLElement)

        With objXMLElement
            .SetAttribute("Assembly", objAssembly.FullName)

            If Not mobjSession Is Nothing Then
                strWebHost = mobjSession.SPFConnection.Servers.SelectedServer.WebHost
                strWebDir = mobjSession.SPFConnection.Servers.SelectedServer.WebDirectory
            End If

            .SetAttribute("WebHost", strWebHost)
            .SetAttribute("WebDir", strWebDir)

        End With

        ' Only root-level nodes, or the children of untagged per-exception roots, are read,
        ' and each tag is treated as an SPFItemStack.
        ' Exceptions and parameters reach the XML through each item's own ConvertToXML, not
        ' through the child tree nodes.
        If tvwExceptions.Nodes.Count <> 0 Then
            For Each objTreeNode As TreeNode In tvwExceptions.Nodes
                If objTreeNode.Tag Is Nothing Then
                    For Each objChildNode As TreeNode In objTreeNode.Nodes
                        objSPFItemStack = objChildNode.Tag
                        objXMLElement.AppendChild(objXMLDoc.ImportNode(objSPFItemStack.ConvertToXML, True))
                    Next
                Else
                    objSPFItemStack = objTreeNode.Tag
                    ' Each ConvertToXML builds its node in its own XmlDocument. A node from
                    ' another document must be imported before it can be appended here.
                    objXMLElement.AppendChild(objXMLDoc.ImportNode(objSPFItemStack.ConvertToXML, True))
                End If
            Next
        End If

        Return objXMLDoc

    End Function

    ''' <summary>
    ''' Checks the innermost exception. It is true only for the exact types SPFServerException
    ''' or LoadException with Number from 4000 to 5999 inclusive; subclasses are not matched.
    ''' </summary>
    Private Shared Function IsServerInfoMessage(ByRef pobjException As Exception) As Boolean

        Dim intNumber As Integer
        Dim objException As Exception

        ' init to False
        IsServerInfoMessage = False

        objException = GetInnerException(pobjException)

        ' if the type is the server or client exception then figure out if it is an informational type of message
        If objException.GetType.Equals(GetType(SPFServerException)) Or objException.GetType.Equals(GetType(LoadException)) Then
            If objException.GetType.Equals(GetType(SPFServerException)) Then
                intNumber = CType(objException, SPFServerException).Number
            Else
                intNumber = CType(objException, LoadException).Number
            End If

            If intNumber >= 4000 And intNumber <= 5999 Then
                ' informational type of message that should be shown as a debug breakpoint
                IsServerInfoMessage = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Same rule for the exact type SPFException with Number from 6000 to 6999 inclusive.
    ''' </summary>
    Private Shared Function IsClientInfoMessage(ByRef pobjException As Exception) As Boolean

        Dim intNumber As Integer
        Dim objException As Exception

        ' init to False
        IsClientInfoMessage = False

        objException = GetInnerException(pobjException)

        ' if the type is the client exception then figure out if it is an informational type of message
        If objException.GetType.Equals(GetType(SPFException)) Then
            intNumber = CType(objException, SPFException).Number

            If intNumber >= 6000 And intNumber <= 6999 Then
                ' informational type of message that should be shown as a debug breakpoint
                IsClientInfoMessage = True
            End If
        End If

    End Function

    Private Shared Function ShowInfoDialog(ByRef pobjException As SPFException) As Windows.Forms.DialogResult

        ' this is a call to the client message dialog is 
        ' presenting a currently modal error message that should be
        ' shown as an informational message.  The final implementation of
        ' this dialog should show a non-modal error message.  This is so 
        ' that the "app" does not have to listen and respond to error events (both
        ' the app and this dialog are currently Modal).
        Return MessageDialog.Show(pobjException, True, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

    End Function

    ''' <summary>
    ''' Follows InnerException to the deepest exception and returns the argument itself when it
    ''' has none.
    ''' </summary>
    Private Shared Function GetInnerException(ByVal pobjException As Exception) As Exception

        If Not pobjException.InnerException Is Nothing Then
            Return GetInnerException(pobjException.InnerException)
        Else
            Return pobjException
        End If

    End Function


    Friend Class SPFItemStack

        Private mstrMethodName As String
        Private mstrFileName As String
        Private mintFileLineNo As Integer
        Private mstrLocation As String

        Private mobjSPFItemException As SPFItemException

        Public ReadOnly Property MethodName() As String
            Get
                Return mstrMethodName
            End Get
        End Property

        Public ReadOnly Property FileName() As String
            Get
                Return mstrFileName
            End Get
        End Property

        Public ReadOnly Property FileLineNo() As Integer
            Get
                Return mintFileLineNo
            End Get
        End Property

        Public ReadOnly Property Location() As String
            Get
                Return mstrLocation
            End Get
        End Property

        ''' <summary>
        ''' GetFileName is Nothing and GetFileLineNumber is 0 when no symbol file is available
        ''' for the frame.
        ''' </summary>
        Public Sub New(ByVal pobjStackFrame As System.Diagnostics.StackFrame, ByVal pobjException As Exception)

            With pobjStackFrame

                mstrFileName = .GetFileName
                ' get the mwthod name of this stack frame.. or the method name of the calling stack frame
                mstrMethodName = GetMethodName(pobjStackFrame)
                mintFileLineNo = .GetFileLineNumber

                mstrLocation = GetLocation(pobjStackFrame)

            End With

            ' if its the top frame add the exception
            If Not pobjException Is Nothing Then
                mobjSPFItemException = New SPFItemException(pobjException)
            End If

        End Sub

        Public Sub New(ByVal pstrStackFrame As String, ByVal pobjException As Exception)

            Dim intInPosition As Integer
            Dim intLineNumPosition As Integer
            Dim strStackFrame As String
            Dim blnParse As Boolean = True

            strStackFrame = pstrStackFrame.Trim
            intInPosition = strStackFrame.IndexOf(" in ")
            intLineNumPosition = strStackFrame.IndexOf(":line ")

            If intInPosition > -1 And intLineNumPosition > -1 Then
                ' Filename and line no included
                mstrFileName = strStackFrame.Substring(intInPosition + 4, (intLineNumPosition - intInPosition - 4))
                mintFileLineNo = Convert.ToInt32(strStackFrame.Substring(intLineNumPosition + 6))
                mstrLocation = strStackFrame.Substring(3, intInPosition - 3)
            Else
                ' These are the header lines the framework writes where a trace was carried
                ' back across a remoting or WCF boundary, not frames. They are labelled "WCF"
                ' and left unparsed, so MethodName stays Nothing for them.
                If pstrStackFrame.StartsWith("Server stack trace") Then
                    blnParse = False
                    mstrLocation = "WCF"
                ElseIf pstrStackFrame.StartsWith("Exception rethrown at") Then
                    blnParse = False
                    mstrLocation = "WCF"
                Else
                    mstrLocation = pstrStackFrame.Substring(pstrStackFrame.IndexOf("at ") + 3)
                End If
            End If

            ' Drops everything from the last "(" and appends "()": "A.B.C(x, y)" becomes
            ' "A.B.C()". The method name keeps the brackets, here "C()".
            If blnParse Then
                ' chop off all parameter values because sometimes these are too verbose
                If mstrLocation.LastIndexOf("("c) >= 0 Then mstrLocation = mstrLocation.Substring(0, mstrLocation.LastIndexOf("("c)) + "()"
                mstrMethodName = mstrLocation.Substring(mstrLocation.LastIndexOf("."c) + 1)
            End If

            ' if its the top frame add the exception
            If Not pobjException Is Nothing Then
                mobjSPFItemException = New SPFItemException(pobjException)
            End If

        End Sub

        ''' <summary>
        ''' Server and load exceptions have no frame, so -1 marks the line number as unknown.
        ''' The -1 appears in the detail list and in the saved XML.
        ''' </summary>
        Public Sub New(ByVal pobjSPFServerException As SPFServerException)

            With pobjSPFServerException

                mstrFileName = .FileName
                mstrMethodName = .Procedure
                mintFileLineNo = -1

                mstrLocation = GetLocation(pobjSPFServerException)

            End With

            mobjSPFItemException = New SPFItemException(pobjSPFServerException)

        End Sub

        Public Sub New(ByVal pobjLoadException As LoadException)

            With pobjLoadException

                mstrFileName = .FileName
                mstrMethodName = .Procedure
                mintFileLineNo = -1

                mstrLocation = GetLocation(pobjLoadException)

            End With

            mobjSPFItemException = New SPFItemException(pobjLoadException)

        End Sub

        ''' <summary>
        ''' Same parsing as the two-argument constructor but without the WCF header checks. The
        ''' method name comes from pstrMethodName, not from the location.
        ''' </summary>
        Public Sub New(ByVal pstrStackFrame As String, ByVal pobjException As Exception, ByVal pstrMethodName As String)


            Dim intInPosition As Integer
            Dim intLineNumPosition As Integer
            Dim strStackFrame As String

            strStackFrame = pstrStackFrame.Trim
            intInPosition = strStackFrame.IndexOf(" in ")
            intLineNumPosition = strStackFrame.IndexOf(":line ")

            If intInPosition > -1 And intLineNumPosition > -1 Then
                ' Filename and line no included
                mstrFileName = strStackFrame.Substring(intInPosition + 4, (intLineNumPosition - intInPosition - 4))
                mintFileLineNo = Convert.ToInt32(strStackFrame.Substring(intLineNumPosition + 6))
                mstrLocation = strStackFrame.Substring(3, intInPosition - 3)
            Else
                mstrLocation = pstrStackFrame.Substring(pstrStackFrame.IndexOf("at ") + 3)
            End If

            ' chop off all parameter values because sometimes these are too verbose
            If mstrLocation.LastIndexOf("("c) >= 0 Then mstrLocation = mstrLocation.Substring(0, mstrLocation.LastIndexOf("("c)) + "()"

            mstrMethodName = pstrMethodName

            ' if its the top frame add the exception
            If Not pobjException Is Nothing Then
                mobjSPFItemException = New SPFItemException(pobjException)
            End If

        End Sub

        ''' <summary>
        ''' ".ctor" is the runtime name of an instance constructor, so it is shown as New.
        ''' Static constructors keep ".cctor".
        ''' </summary>
        Private Function GetMethodName(ByVal pobjStackFrame As System.Diagnostics.StackFrame) As String

            ' A frame may carry no method (Mono gives such frames for runtime wrappers).
            If pobjStackFrame.GetMethod Is Nothing Then
                Return "Unknown"
            ElseIf pobjStackFrame.GetMethod.Name = ".ctor" Then
                Return "New"
            Else
                Return pobjStackFrame.GetMethod.Name
            End If

        End Function

        ''' <summary>
        ''' A file "C:\src\Foo.vb" with method "Bar" gives "Foo.Bar()". Without a file name the
        ''' result is just "Bar()".
        ''' </summary>
        Private Function GetLocation(ByVal pobjStackFrame As System.Diagnostics.StackFrame) As String

            Dim objFileInfo As System.IO.FileInfo
            Dim strLocation As String = ""

            If Not pobjStackFrame.GetFileName = "" Then
                objFileInfo = New System.IO.FileInfo(pobjStackFrame.GetFileName)
                strLocation = objFileInfo.Name.Substring(0, objFileInfo.Name.Length - objFileInfo.Extension.Length)
            End If

            If strLocation <> "" Then
                strLocation &= "."
            End If

            Return strLocation & GetMethodName(pobjStackFrame) & "()"

        End Function

        ''' <summary>
        ''' Keeps the last dotted segment of Source, so Source "A.B.Core" with Procedure "Load"
        ''' gives "Core.Load()". A Source without a dot is kept whole, and an empty one gives
        ''' just "Load()".
        ''' </summary>
        Private Function GetLocation(ByVal pobjLoadException As Client.LoadException) As String

            Dim strLocation As String

            With pobjLoadException
                strLocation = .Source
                If Not strLocation.LastIndexOf(".") = 0 Then
                    strLocation = strLocation.Substring(strLocation.LastIndexOf(".") + 1)
                End If

                If strLocation <> "" Then
                    strLocation &= "."
                End If

                strLocation &= .Procedure & "()"

            End With

            Return strLocation

        End Function

        ''' <summary>
        ''' Same rule as the LoadException overload.
        ''' </summary>
        Private Function GetLocation(ByVal pobjSPFServerException As Client.SPFServerException) As String

            Dim strLocation As String

            With pobjSPFServerException
                strLocation = .Source
                If Not strLocation.LastIndexOf(".") = 0 Then
                    strLocation = strLocation.Substring(strLocation.LastIndexOf(".") + 1)
                End If

                If strLocation <> "" Then
                    strLocation &= "."
                End If

                strLocation &= .Procedure & "()"

            End With

            Return strLocation

        End Function

        Public Function ConvertToTreeNode(ByVal pobjImageList As Forms.SPFImageList) As TreeNode

            Dim objTreeNode As New TreeNode(mstrLocation)

            If Not pobjImageList Is Nothing Then
                With pobjImageList
                    objTreeNode.ImageIndex = .GetImageIndex(SPFImageList.IconSize.SMALL, "LookUp")
                    objTreeNode.SelectedImageIndex = objTreeNode.ImageIndex
                End With
            End If

            ' The tag lets AfterSelect and ConvertExceptionsToXML get this item back from the
            ' node.
            objTreeNode.Tag = Me

            ' Only the top frame carries an exception, so only that node gets an exception
            ' child.
            If Not mobjSPFItemException Is Nothing Then
                objTreeNode.Nodes.Add(mobjSPFItemException.ConvertToTreeNode(pobjImageList))
            End If

            Return objTreeNode

        End Function

        ''' <summary>
        ''' Columns and rows are rebuilt on every call because stack and exception nodes share
        ''' the same lvwDetail.
        ''' </summary>
        Public Sub ConvertToListView(ByRef pobjListView As ListView)
            With pobjListView
                .Columns.Clear()

                .Columns.Add(SPFResources.GetString(7651), 100, HorizontalAlignment.Left)
                .Columns.Add(SPFResources.GetString(8681), 500, HorizontalAlignment.Left)

                .Items.Clear()

                Dim objListViewItem As ListViewItem

                objListViewItem = .Items.Add(SPFResources.GetString(9401))
                objListViewItem.SubItems.Add(mstrFileName)

                objListViewItem = .Items.Add(SPFResources.GetString(9402))
                objListViewItem.SubItems.Add(mstrMethodName)

                objListViewItem = .Items.Add(SPFResources.GetString(9403))
                objListViewItem.SubItems.Add(mintFileLineNo.ToString)

            End With
        End Sub

        Public Function ConvertToXML() As System.Xml.XmlNode

            Dim objXmlDoc As New System.Xml.XmlDocument()
            Dim objXmlElement As System.Xml.XmlElement = objXmlDoc.CreateElement("StackTrace")

            objXmlDoc.AppendChild(objXmlElement)

            With objXmlElement
                .SetAttribute("File", mstrFileName)
                .SetAttribute("Method", mstrMethodName)
                ' This is -1 for server and load frames, and 0 when the frame had no line
                ' information.
                .SetAttribute("LineNo", mintFileLineNo.ToString)
            End With

            If Not mobjSPFItemException Is Nothing Then
                objXmlElement.AppendChild(objXmlDoc.ImportNode(mobjSPFItemException.ConvertToXML, True))
            End If

            Return objXmlElement

        End Function

    End Class

    Friend Class SPFItemException

        Private mintNumber As Integer
        Private mstrTypeName As String
        Private mstrMessage As String
        Private mstrSource As String

        Private mobjParameters As SPFItemParameters
        Private mobjSPFParameters As SPFException.SPFParameters

        Public ReadOnly Property Number() As Integer
            Get
                Return mintNumber
            End Get
        End Property
        Public ReadOnly Property TypeName() As String
            Get
                Return mstrTypeName
            End Get
        End Property
        Public ReadOnly Property Message() As String
            Get
                Return mstrMessage
            End Get
        End Property
        Public ReadOnly Property Source() As String
            Get
                Return mstrSource
            End Get
        End Property
        Public ReadOnly Property Parameters() As SPFException.SPFParameters
            Get
                Return mobjSPFParameters
            End Get
        End Property

        ''' <summary>
        ''' SPFException and its subclasses supply Number and Parameters. Any other exception
        ''' gets Number -1 and no parameters.
        ''' </summary>
        Public Sub New(ByVal pobjException As Exception)

            If pobjException.GetType.IsSubclassOf(GetType(SPFException)) Or pobjException.GetType.Equals(GetType(SPFException)) Then
                Dim objSPFException As SPFException = pobjException
                With objSPFException

                    mintNumber = .Number
                    mstrTypeName = .GetType.Name
                    mstrMessage = .Message
                    mstrSource = .Source

                    ' Parameters are kept only when there is at least one. SPFItemParameters
                    ' returns Nothing rather than an empty array when it has none, so the
                    ' AddRange in ConvertToTreeNode and the loop in ConvertToXML depend on
                    ' this check.
                    If Not .Parameters.Count = 0 Then
                        mobjSPFParameters = .Parameters
                        mobjParameters = New SPFItemParameters(.Parameters)
                    End If

                End With
            Else
                With pobjException
                    mintNumber = -1
                    mstrTypeName = .GetType.Name
                    mstrMessage = .Message
                    mstrSource = .Source

                End With
            End If

        End Sub

        Public Function ConvertToTreeNode(ByVal pobjImageList As Forms.SPFImageList) As TreeNode

            Dim objTreeNode As New TreeNode(mstrMessage)

            If Not pobjImageList Is Nothing Then
                With pobjImageList
                    objTreeNode.ImageIndex = .GetImageIndex(SPFImageList.IconSize.SMALL, "Exception")
                    objTreeNode.SelectedImageIndex = objTreeNode.ImageIndex
                End With
            End If

            objTreeNode.Tag = Me

            If Not mobjParameters Is Nothing Then
                objTreeNode.Nodes.AddRange(mobjParameters.ConvertToTreeNodes(pobjImageList, Me))
            End If

            Return objTreeNode

        End Function

        Public Sub ConvertToListView(ByRef pobjListView As ListView)

            With pobjListView
                .Columns.Clear()

                .Columns.Add("Attribute", 100, HorizontalAlignment.Left)
                .Columns.Add("Value", 500, HorizontalAlignment.Left)

                .Items.Clear()

                Dim objListViewItem As ListViewItem

                objListViewItem = .Items.Add("Type")
                objListViewItem.SubItems.Add(mstrTypeName)

                objListViewItem = .Items.Add("Number")
                objListViewItem.SubItems.Add(mintNumber.ToString)

                objListViewItem = .Items.Add("Message")
                objListViewItem.SubItems.Add(mstrMessage)

                objListViewItem = .Items.Add("Source")
                objListViewItem.SubItems.Add(mstrSource)

            End With

        End Sub

        Public Function ConvertToXML() As System.Xml.XmlNode
            Dim objXmlDoc As New System.Xml.XmlDocument()
            Dim objXmlElement As System.Xml.XmlElement = objXmlDoc.CreateElement("Exception")

            objXmlDoc.AppendChild(objXmlElement)

            With objXmlElement
                .SetAttribute("Type", mstrTypeName)
                .SetAttribute("Number", mintNumber.ToString)
                .SetAttribute("Message", mstrMessage)
                .SetAttribute("Source", mstrSource)
            End With

            If Not mobjParameters Is Nothing Then
                For Each objXmlNode As System.Xml.XmlNode In mobjParameters.ConvertToXML
                    objXmlElement.AppendChild(objXmlDoc.ImportNode(objXmlNode, True))
                Next
            End If

            Return objXmlElement

        End Function


    End Class

    Friend Class SPFItemParameters

        Private mobjParameters As SPFException.SPFParameters

        Public ReadOnly Property Count() As Integer
            Get
                Return mobjParameters.Count
            End Get
        End Property

        Public Sub New(ByVal pobjParameters As SPFException.SPFParameters)

            mobjParameters = pobjParameters

        End Sub

        Public Function ConvertToTreeNodes(ByVal pobjImageList As Forms.SPFImageList, ByVal pobjItemException As SPFItemException) As TreeNode()

            Dim intIndex As Integer = 0
            Dim objTreeNodes() As TreeNode = Nothing
            Dim objTreeNode As TreeNode

            For Each objParameter As SPFException.SPFParameter In mobjParameters

                objTreeNode = New TreeNode(objParameter.Info)
                If Not pobjImageList Is Nothing Then
                    objTreeNode.ImageIndex = pobjImageList.GetImageIndex(SPFImageList.IconSize.SMALL, "Parameter")
                    objTreeNode.SelectedImageIndex = objTreeNode.ImageIndex
                End If
                ' Parameter nodes carry the owning SPFItemException as their tag, so selecting
                ' one shows that exception's details.
                objTreeNode.Tag = pobjItemException

                ' The array grows by one element per parameter and stays Nothing when there
                ' are none.
                ReDim Preserve objTreeNodes(intIndex)

                objTreeNodes(intIndex) = objTreeNode

                intIndex += 1

            Next

            Return objTreeNodes

        End Function

        ''' <summary>
        ''' The elements belong to a local XmlDocument, and SPFItemException.ConvertToXML
        ''' imports each one. Returns Nothing when there are no parameters.
        ''' </summary>
        Public Function ConvertToXML() As System.Xml.XmlNode()

            Dim objXmlDoc As New System.Xml.XmlDocument
            Dim objXmlElement As System.Xml.XmlElement
            Dim intIndex As Integer = 0
            Dim objXmlNodes() As System.Xml.XmlNode = Nothing

            For Each objParameter As SPFException.SPFParameter In mobjParameters
                objXmlElement = objXmlDoc.CreateElement("Parameter")
                objXmlElement.SetAttribute("Info", objParameter.Info)
                ReDim Preserve objXmlNodes(intIndex)
                objXmlNodes(intIndex) = objXmlElement
                intIndex += 1
            Next

            Return objXmlNodes

        End Function

    End Class


End Class
