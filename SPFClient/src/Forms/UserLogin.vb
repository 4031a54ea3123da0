' A login dialog that collects a user name and password and lets the user pick, add, edit or
' remove a server in the client connection's server list. Every server choice ends in
' SetSelectedIndex, reached directly or through the combo's SelectedIndexChanged when
' RefreshServers or cmdNew set SelectedIndex. SetSelectedIndex keeps the combo and the
' connection's SelectedIndex in step, decides whether the server is authenticated, enables OK to
' match, and refills the credential boxes. The DeferAuthentication flag is set around some
' selection changes so that they skip the untrusted server check. EnableLoginOptions must be
' called before the form loads, because only Load reads its flags.
Namespace Forms
Public Class UserLogin
    Inherits SPF.Client.Forms.BaseForm
    ''' <summary>
    ''' Cached credentials, set by the constructor and the Leave handlers; UpdateUserPasswordDisplay
    ''' copies them back into the text boxes each time the selected server changes.
    ''' </summary>
    Dim mstrUserName As String
    Dim mstrPassword As String
    ''' <summary>
    ''' While True, SetSelectedIndex does not call IsAuthenticated_NotTrusted for an untrusted
    ''' server without NTLM credentials, and leaves OK disabled for it.
    ''' </summary>
    Dim mblnDeferAuthentication As Boolean = False
    ''' <summary>
    ''' Read only in UserLogin_Load; set through EnableLoginOptions.
    ''' </summary>
    Dim mblnEnableLoginOptions As Boolean = True
    Dim mblnHideServersCombo As Boolean = False

#Region "Constructors"

    Private Sub New()
        InitializeComponent()
        Initialise()
    End Sub
    Public Sub New(ByRef pobjSPFWindowsClient As SPF.Client.SPFWindowsClient)
        MyBase.New(pobjSPFWindowsClient)

        InitializeComponent()
        Initialise()
    End Sub
    Public Sub New(ByRef pobjSPFWindowsClient As SPF.Client.SPFWindowsClient, ByVal pstrUserName As String)
        Me.New(pobjSPFWindowsClient, pstrUserName, "", False)

    End Sub
    ''' <summary>
    ''' The fields start as Nothing, which VB compares equal to "", so on this path the passed
    ''' credentials are always cached. They are cached before Initialise so that the
    ''' SetSelectedIndex run from RefreshServers can show them.
    ''' </summary>
    Public Sub New(ByRef pobjSPFWindowsClient As SPF.Client.SPFWindowsClient, ByVal pstrUserName As String, ByVal pstrPassword As String, ByVal pblnDisableServerbox As Boolean)
        MyBase.New(pobjSPFWindowsClient)
        InitializeComponent()
        If (mstrUserName = "") Then
            mstrPassword = pstrPassword
            mstrUserName = pstrUserName
        End If
        Initialise()
        ' Disabled after Initialise, so the server chosen there cannot be changed by the user.
        If pblnDisableServerbox = True Then
            cboServer.Enabled = False
        End If
    End Sub


#End Region

#Region "Form Initialisation"

    ''' <summary>
    ''' Sets captions from resource IDs and mirrors the selected server's SSL and trusted state into
    ''' check boxes that stay disabled, so they only display the server's settings.
    ''' </summary>
    Private Sub Initialise()

        Text = SPF.Client.Resources.SPFResources.GetString(7148)
        lblLabels0.Text = SPF.Client.Resources.SPFResources.GetStringWithColon(7051)
        lblLabels1.Text = SPF.Client.Resources.SPFResources.GetStringWithColon(7041)
        lblServer.Text = SPF.Client.Resources.SPFResources.GetStringWithColon(7047)
        cmdOK.Text = SPF.Client.Resources.SPFResources.GetString(7166)
        cmdCancel.Text = SPF.Client.Resources.SPFResources.GetString(7080)
        chkSSL.Text = SPF.Client.Resources.SPFResources.GetString(9069)
        chkTrusted.Text = SPF.Client.Resources.SPFResources.GetString(9070)
        cmdEdit.Text = SPF.Client.Resources.SPFResources.GetStringWithElipses(8754)
        cmdNew.Text = SPF.Client.Resources.SPFResources.GetStringWithElipses(7328)
        cmdOptions.Text = SPF.Client.Resources.SPFResources.GetString(9067)
        chkSSL.Enabled = False
        chkSSL.Checked = SPFWindowsClient.SPFConnection.Servers.SelectedServer.ConnectionType = "https"
        chkTrusted.Enabled = False
        chkTrusted.Checked = SPFWindowsClient.SPFConnection.Servers.SelectedServer.Trusted
        With SPFWindowsClient.SPFConnection.Servers.SelectedServer
            ' Only an untrusted server that already holds NTLM credentials for its StartURL is
            ' checked during the first RefreshServers; every other case is deferred, so opening
            ' the dialog does not call IsAuthenticated_NotTrusted.
            If .Trusted = False AndAlso .Credentials Is Nothing = False AndAlso .Credentials.GetCredential(New Uri(.StartURL), "NTLM") Is Nothing = False Then
                'do nothing
            Else
                DeferAuthentication = True
            End If
        End With

        RefreshServers()
        ' Cleared so that later selections made by the user are checked.
        DeferAuthentication = False

    End Sub

#End Region

    Public Property Username() As String
        Get
            Return txtUserName.Text
        End Get
        Set(ByVal pstrUsername As String)
            txtUserName.Text = pstrUsername
        End Set
    End Property

    Public Property Password() As String
        Get
            Return txtPassword.Text
        End Get
        Set(ByVal pstrPassword As String)
            txtPassword.Text = pstrPassword
        End Set
    End Property

    ''' <summary>
    ''' Requires a selected server; with none, SelectedItem is Nothing and the call throws.
    ''' </summary>
    Public ReadOnly Property Hostname() As String
        Get
            Return cboServer.SelectedItem.ToString
        End Get
    End Property

    Private Property DeferAuthentication() As Boolean
        Get
            Return mblnDeferAuthentication
        End Get
        Set(ByVal Value As Boolean)
            mblnDeferAuthentication = Value
        End Set
    End Property

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' ReadOnly is set by UpdateUserPasswordDisplay for AutoLogin servers. A blank user
            ' name is rejected only when the boxes are editable, and setting DialogResult closes
            ' the modal dialog.
            If txtUserName.ReadOnly = False Then 'this is not autologon - the username and password textboxes are editable
                If Username = "" Then
                    MessageDialog.Show(6208, True, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Else
                    DialogResult = System.Windows.Forms.DialogResult.OK
                End If
            Else
                DialogResult = System.Windows.Forms.DialogResult.OK
            End If
        Catch ex As System.Exception
            ExceptionDialog.ShowException(ex, SPFWindowsClient)
        End Try
    End Sub
    Private Sub cboServer_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboServer.SelectedIndexChanged
        Try
            ' The attempt count is reset when the combo text no longer matches the connection's
            ' selected server; SetSelectedIndex then sets it to 1 for the newly selected server as
            ' well.
            If SPFWindowsClient.SPFConnection.Servers.SelectedServer.Name <> cboServer.Text Then
                SPFWindowsClient.SPFConnection.Servers.SelectedServer.AuthorisationAttemptCount = 1
            End If
            SetSelectedIndex(cboServer.SelectedIndex)

        Catch ex As System.Exception
            ExceptionDialog.ShowException(ex, SPFWindowsClient)
        End Try

    End Sub

    ''' <summary>
    ''' Caches the typed password so that it survives the rewrite of the boxes on a server switch.
    ''' </summary>
    Private Sub txtPassword_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.Leave
        mstrPassword = txtPassword.Text
    End Sub

    ''' <summary>
    ''' Caches the typed user name for the same reason.
    ''' </summary>
    Private Sub txtUserName_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUserName.Leave
        mstrUserName = txtUserName.Text
    End Sub

    ''' <summary>
    ''' The caption shows the current state. If it matches resource 9067, the form expands to
    ''' 290/225 and the caption becomes 9068; otherwise it collapses back to 198/130, the size Load
    ''' uses when options are enabled.
    ''' </summary>
    Private Sub cmdOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOptions.Click
        Dim intHeight As Integer
        Dim intGrpHeight As Integer
        If cmdOptions.Text = SPF.Client.Resources.SPFResources.GetString(9067) Then
            cmdOptions.Text = SPF.Client.Resources.SPFResources.GetString(9068)
            intHeight = 290
            intGrpHeight = 225
            chkSSL.Visible = True
            chkTrusted.Visible = True
            tlpEditOptionsPanel.Visible = True
            tlpEditButtonsPanel.Visible = True
        Else
            cmdOptions.Text = SPF.Client.Resources.SPFResources.GetString(9067)
            intHeight = 198
            intGrpHeight = 130
            chkSSL.Visible = False
            chkTrusted.Visible = False
            tlpEditOptionsPanel.Visible = False
            tlpEditButtonsPanel.Visible = False
        End If
        'Store expected width and height - setting AutoSize = True appears to double width and height.
        AutoSize = True
        grpInfo.AutoSize = True
        Dim width As Integer = Me.Width
        Dim grpWidth As Integer = grpInfo.Width
        ' AutoSize is switched off again so that the explicit heights below take effect.
        AutoSize = False
        grpInfo.AutoSize = False
        Me.Width = width
        grpInfo.Width = grpWidth
        Me.Height = intHeight
        grpInfo.Height = intGrpHeight
    End Sub

    Private Sub cmdNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNew.Click

        Try
            Dim objServerForm As ServerForm = New ServerForm(SPFWindowsClient)

            objServerForm.Action = ServerForm.ServerFormAction.Create

            If objServerForm.ShowDialog = Windows.Forms.DialogResult.OK Then

                ' The new server is appended to the combo, so selecting lngServerIndex assumes Add
                ' placed it at that same index. Setting SelectedIndex raises SelectedIndexChanged,
                ' which runs SetSelectedIndex and checks the new server.
                Dim lngServerIndex As Integer = SPFWindowsClient.SPFConnection.Servers.Add(objServerForm.ServerName, objServerForm.WebHost, objServerForm.WebDirectory, True, objServerForm.SSL, objServerForm.Trusted)

                cboServer.Items.Add(SPFWindowsClient.SPFConnection.Servers.Item(lngServerIndex))
                cboServer.SelectedIndex = lngServerIndex

            End If

        Catch ex As System.Exception
            ExceptionDialog.ShowException(ex, SPFWindowsClient)
        End Try


    End Sub

    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
        Try

            Dim objServerForm As ServerForm = New ServerForm(SPFWindowsClient)
            objServerForm.Action = ServerForm.ServerFormAction.Edit

            With SPFWindowsClient.SPFConnection.Servers

                ' Only editable servers open in the editor; for any other server the dialog shows
                ' message 6147.
                If .SelectedServer.Editable Then
                    objServerForm.ServerName = .SelectedServer.Name
                    objServerForm.WebHost = .SelectedServer.WebHost
                    objServerForm.WebDirectory = .SelectedServer.WebDirectory
                    objServerForm.SSL = .SelectedServer.ConnectionType = "https"
                    objServerForm.Trusted = .SelectedServer.Trusted

                    Select Case objServerForm.ShowDialog
                        Case DialogResult.OK
                            .SelectedServer.Name = objServerForm.ServerName
                            .SelectedServer.WebHost = objServerForm.WebHost
                            .SelectedServer.WebDirectory = objServerForm.WebDirectory
                            If objServerForm.SSL Then
                                .SelectedServer.ConnectionType = "https"
                            Else
                                .SelectedServer.ConnectionType = "http"
                            End If
                            .SelectedServer.Trusted = objServerForm.Trusted
                            ' Rebuilds the combo so that the edited name appears, and reselects
                            ' the connection's current index.
                            RefreshServers()

                        ' An Abort result from the server form means the selected server is
                        ' deleted.
                        Case DialogResult.Abort

                            ' Deferral covers both the removal and the move to the first server,
                            ' so neither step calls IsAuthenticated_NotTrusted; the flag is
                            ' cleared afterwards.
                            DeferAuthentication = True
                            .Remove(.SelectedServer)
                            RefreshServers()
                            ' With the list now empty, there is nothing to select.
                            If cboServer.Items.Count > 0 Then
                                SetSelectedIndex(0)
                            End If
                            DeferAuthentication = False

                    End Select

                Else
                    MessageDialog.Show(6147, False, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1, New String() {})
                End If

            End With

        Catch ex As System.Exception
            ExceptionDialog.ShowException(ex, SPFWindowsClient)
        End Try
    End Sub

    ''' <summary>
    ''' The form opens collapsed. When login options are disabled, the Options button is removed,
    ''' the form uses the smaller 166/103 size, and the server row can also be hidden.
    ''' </summary>
    Private Sub UserLogin_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        chkSSL.Visible = False
        chkTrusted.Visible = False
        tlpEditButtonsPanel.Visible = False
        tlpEditOptionsPanel.Visible = False
        'Store expected width and height - setting AutoSize = True appears to double width and height.
        AutoSize = True
        grpInfo.AutoSize = True
        Dim width As Integer = Me.Width
        Dim grpWidth As Integer = grpInfo.Width
        AutoSize = False
        grpInfo.AutoSize = False
        Me.Width = width
        grpInfo.Width = grpWidth
        If mblnEnableLoginOptions Then
            Me.Height = 198
            grpInfo.Height = 130
        Else
            If mblnHideServersCombo = True Then
                HideServersCombo()
            End If
            Me.Height = 166
            grpInfo.Height = 103
            cmdOptions.Visible = False
        End If

        txtUserName.Width = 225
        txtPassword.Width = 225
        cboServer.Width = 225
    End Sub

    ''' <summary>
    ''' Clearing and refilling the combo and then setting SelectedIndex raises SelectedIndexChanged,
    ''' so a refresh also runs SetSelectedIndex for the connection's selected server.
    ''' </summary>
    Private Sub RefreshServers()
        cboServer.Items.Clear()
        cboServer.Items.AddRange(SPFWindowsClient.SPFConnection.Servers.toArray)
        cboServer.SelectedIndex = SPFWindowsClient.SPFConnection.Servers.SelectedIndex
    End Sub
    Private Sub SetSelectedIndex(ByVal pintSelectedIndex As Integer)

        Cursor = Cursors.WaitCursor
        cboServer.SelectedIndex = pintSelectedIndex
        SPFWindowsClient.SPFConnection.Servers.SelectedIndex = pintSelectedIndex

        With SPFWindowsClient.SPFConnection.Servers.SelectedServer
            mobjToolTip.SetToolTip(cboServer, .ConnectionType & "://" & .WebHost & "/" & .WebDirectory)
            chkSSL.Checked = .ConnectionType = "https"
            chkTrusted.Checked = .Trusted
        End With
        SPF.Diagnostics.Tracing.Info(SPF.Diagnostics.TracingTypes.SPFClient, ": SPFClient.Forms.UserLogin.SetSelectedIndex.1 - Set the selected index to " & SPFWindowsClient.SPFConnection.Servers.SelectedServer.Name)
        'Authenticate SPFWindowsClient before calling RefreshServers to make sure
        'that authentication will be successful and not hang during subsequent calls.
        Dim blnIsAuthenticated As Boolean = False
        With SPFWindowsClient.SPFConnection.Servers.SelectedServer
            If .Trusted = False Then
                ' An untrusted server without NTLM credentials is checked by the server call
                ' unless deferred, and counts as unauthenticated when deferred. An untrusted
                ' server with credentials is treated as authenticated without a call. A trusted
                ' server uses IsAuthenticated_Trusted.
                If DeferAuthentication = False AndAlso (.Credentials Is Nothing OrElse .Credentials.GetCredential(New Uri(.StartURL), "NTLM") Is Nothing) Then

                    blnIsAuthenticated = .IsAuthenticated_NotTrusted

                ElseIf DeferAuthentication = True AndAlso (.Credentials Is Nothing OrElse .Credentials.GetCredential(New Uri(.StartURL), "NTLM") Is Nothing) Then
                    blnIsAuthenticated = False
                Else
                    blnIsAuthenticated = True

                End If
            Else
                If .Trusted Then
                    blnIsAuthenticated = .IsAuthenticated_Trusted
                End If

            End If

            ' Every selection resets the attempt count to 1, whatever the result.
            .AuthorisationAttemptCount = 1
        End With

        ' OK is available only for a server judged authenticated.
        If blnIsAuthenticated = False Then
            SPF.Diagnostics.Tracing.Info(SPF.Diagnostics.TracingTypes.SPFClient, ": SPFClient.Forms.UserLogin.SetSelectedIndex.3 - The selected server " & SPFWindowsClient.SPFConnection.Servers.SelectedServer.Name & " is not responding")
            cmdOK.Enabled = False
        Else
            cmdOK.Enabled = True
            SPF.Diagnostics.Tracing.Info(SPF.Diagnostics.TracingTypes.SPFClient, ": SPFClient.Forms.UserLogin.SetSelectedIndex.4 - Check to see if selected server " & SPFWindowsClient.SPFConnection.Servers.SelectedServer.Name & " is Authenticated")
        End If

        UpdateUserPasswordDisplay()

        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Fills the credential boxes for the selected server. For an AutoLogin server they are blanked
    ''' and locked, so cmdOK skips the blank-name check.
    ''' </summary>
    Private Sub UpdateUserPasswordDisplay()
        With SPFWindowsClient.SPFConnection.Servers.SelectedServer
            If .AutoLogin Then
                txtUserName.Text = ""
                txtUserName.ReadOnly = True
                txtPassword.Text = ""
                txtPassword.ReadOnly = True
            Else
                txtUserName.Select()

                ' The cached name is shown first. If it is empty, Environment.UserName becomes the
                ' cached name and is written back through Username, so a blank cache shows the
                ' Windows user name.
                txtUserName.Text = mstrUserName
                If mstrUserName = "" Then
                    mstrUserName = Environment.UserName
                End If
                Username = mstrUserName

                txtUserName.ReadOnly = False

                ' The password is restored from the cache and may be empty.
                txtPassword.Text = mstrPassword
                Password = mstrPassword
                txtPassword.ReadOnly = False

            End If
        End With
    End Sub

    Private Sub HideServersCombo()
        lblServer.Visible = False
        cboServer.Visible = False
    End Sub

    ''' <summary>
    ''' Keeps the server combo visible.
    ''' </summary>
    Public Sub EnableLoginOptions(ByVal pblnEnableLoginOptions As Boolean)
        EnableLoginOptions(pblnEnableLoginOptions, False)
    End Sub

    ''' <summary>
    ''' Only stores the flags, which UserLogin_Load applies, so this must be called before the form
    ''' is shown.
    ''' </summary>
    Public Sub EnableLoginOptions(ByVal pblnEnableLoginOptions As Boolean, ByVal pblnHideServersCombo As Boolean)

        mblnEnableLoginOptions = pblnEnableLoginOptions
        mblnHideServersCombo = pblnHideServersCombo

    End Sub

End Class
End Namespace
