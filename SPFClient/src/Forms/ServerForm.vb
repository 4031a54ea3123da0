' Dialog for entering or editing one server's connection details: name, web host, web directory,
' SSL and trusted flags. Each of these properties reads and writes its control directly, so the
' caller fills them before showing the form and reads them back afterwards. Setting Action picks
' the title and whether Delete is visible. OK and Validate both refuse to go on while any of the
' three text fields is empty. Validate builds a server object from the current values and tries to
' authenticate, while OK closes with DialogResult.OK.
Imports System.ComponentModel

Imports SPF.Client.Administration.SPFServer
Imports SPF.Client.Resources.SPFResources
Imports SPF.Client.Resources.ArgusMessages

Namespace Forms
Public Class ServerForm
    Inherits BaseForm

#Region "****************** Enumerators ********************"

    Public Enum ServerFormAction
        Create = 0
        Edit = 1
    End Enum

#End Region '/Enumerators

#Region " Member Variables"

    ''' <summary>
    ''' Defaults to Create, but the title and Delete visibility are only applied in the Action
    ''' setter, so a caller must set Action for them to change.
    ''' </summary>
    Private mtypServerFormAction As ServerFormAction = ServerFormAction.Create

#End Region 'Member Variables

#Region " Constructor "

    ''' <summary>
    ''' The base constructor runs first, then the designer builds the controls, and Initialise comes
    ''' last because it writes localized text into those controls.
    ''' </summary>
    Public Sub New(ByVal pobjWindowsClient As SPFWindowsClient)

        MyBase.New(pobjWindowsClient)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Initialise the form
        Initialise()
    End Sub

#End Region 'Constructor

#Region " Properties "

    <Category("SmartPlant Foundation")> _
    Public Property Action() As ServerFormAction
        Get
            Return mtypServerFormAction
        End Get
        Set(ByVal value As ServerFormAction)
            mtypServerFormAction = value

            ' Create hides Delete, since there is nothing saved to delete yet. Any value outside
            ' the two cases leaves title and button unchanged.
            Select Case mtypServerFormAction
                Case ServerFormAction.Create
                    Me.Text = SPF.Client.Resources.SPFResources.GetString(SPF__Administration__CreateServer_Title)
                    Me.cmdDelete.Visible = False
                Case ServerFormAction.Edit
                    Me.Text = SPF.Client.Resources.SPFResources.GetString(SPF__Administration__EditServer_Title)
                    Me.cmdDelete.Visible = True
            End Select
        End Set
    End Property

    <Category("SmartPlant Foundation")> _
    Public Property ServerName() As String
        Get
            Return Me.txtServerName.Text
        End Get
        Set(ByVal value As String)
            Me.txtServerName.Text = value
        End Set
    End Property

    <Category("SmartPlant Foundation")> _
    Public Property WebHost() As String
        Get
            Return Me.txtWebHost.Text
        End Get
        Set(ByVal value As String)
            Me.txtWebHost.Text = value
        End Set
    End Property

    <Category("SmartPlant Foundation")> _
    Public Property WebDirectory() As String
        Get
            Return Me.txtWebDirectory.Text
        End Get
        Set(ByVal value As String)
            Me.txtWebDirectory.Text = value
        End Set
    End Property

    <Category("SmartPlant Foundation")> _
    Public Property SSL() As Boolean
        Get
            Return chkSSL.Checked
        End Get
        Set(ByVal value As Boolean)
            chkSSL.Checked = value
        End Set
    End Property

    <Category("SmartPlant Foundation")> _
    Public Property Trusted() As Boolean
        Get
            Return chkTrusted.Checked
        End Get
        Set(ByVal value As Boolean)
            chkTrusted.Checked = value
        End Set
    End Property

#End Region 'Properties

#Region " Methods "

    ''' <summary>
    ''' Closes without setting DialogResult, so the form never returns OK this way.
    ''' </summary>
    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDelete.Click

        Me.Close()

    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' Or evaluates all three comparisons. Only a truly empty field fails, so a field holding
        ' only spaces passes.
        If Me.txtServerName.Text = "" Or Me.txtWebDirectory.Text = "" Or Me.txtWebHost.Text = "" Then
            MessageDialog.Show(SPF.Client.Resources.ArgusMessages.SPF_Common__Message__RequiredField, True, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Return
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdValidate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdValidate.Click
        If Me.txtServerName.Text = "" Or Me.txtWebDirectory.Text = "" Or Me.txtWebHost.Text = "" Then
            MessageDialog.Show(SPF.Client.Resources.ArgusMessages.SPF_Common__Message__RequiredField, True, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Return
        End If
        Me.Cursor = Cursors.WaitCursor
        ' The trusted flag passed here also decides below which authentication call is made. The
        ' fourth argument is always True, whatever the form shows.
        Dim server As New Administration.SPFServer(Me.ServerName, Me.WebHost, Me.WebDirectory, True, Me.SSL, Me.Trusted)

        Dim bolValid As Boolean = False
        If Not server.Trusted Then
            bolValid = server.IsAuthenticated_NotTrusted()
        Else
            bolValid = server.IsAuthenticated_Trusted()
        End If

        ' Only success gets a message from this form; a failed check shows nothing here.
        If bolValid Then
            MessageDialog.Show(SPF.Client.Resources.ArgusMessages.SPF_Common__ConnectionSuccessfulMessage, True, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If

        server = Nothing
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' AutoSize is switched on briefly so layout sizes the group and form widths to their contents.
    ''' Those widths are captured, AutoSize is turned off, and the widths are put back. The heights
    ''' are then fixed at 192 and 261, so only the width follows the content.
    ''' </summary>
    Private Sub ServerForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.AutoSize = True
        Me.grpInfo.AutoSize = True

        Dim nWidth1 As Integer = Me.grpInfo.Width
        Dim nWidth2 As Integer = Me.Width

        Me.AutoSize = False
        Me.grpInfo.AutoSize = False

        Me.grpInfo.Width = nWidth1
        Me.Width = nWidth2

        Me.grpInfo.Height = 192
        Me.Height = 261
    End Sub

    ''' <summary>
    ''' Label texts get a trailing colon through GetStringWithColon, while buttons and check boxes
    ''' use the plain resource string.
    ''' </summary>
    Private Sub Initialise()
        Me.lblName.Text = GetStringWithColon(SPF_Common__Label__Name)
        Me.lblWebHost.Text = GetStringWithColon(SPF__Administration__SPFServers_WebHost_Label)
        Me.lblWebDirectory.Text = GetStringWithColon(SPF__Administration__SPFServers_WebDirectory_Label)

        Me.cmdDelete.Text = GetString(SPF_Common__Button__Delete)
        Me.cmdOK.Text = GetString(SPF_Common__OK)
        Me.cmdCancel.Text = GetString(SPF_Common__Cancel)
        Me.cmdValidate.Text = GetString(SPF_Common__label__Validate)

        Me.chkSSL.Text = GetString(SPF__Administration__SPFServers_SSL_Field)
        Me.chkTrusted.Text = GetString(SPF__Administration__SPFServers_Trusted_Field)

    End Sub

#End Region 'Methods

End Class 'ServerForm
End Namespace
