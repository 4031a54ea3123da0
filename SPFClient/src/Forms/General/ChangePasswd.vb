Imports SPF.Utilities
Imports SPF.Client.Resources

Namespace Forms.General
''' <summary>
''' #917970-User Item Password Maintenance
'''   Form created changed to allow users to change their passwords                                       
''' </summary>
Public Class ChangePasswd
    Inherits BaseForm
#Region "Variables"
    ''' <summary>
    ''' Indicates if the user has been authorised to change the password
    ''' </summary>
    Private mblnAllowChangePassword As Boolean
    ''' <summary>
    ''' Indicates how many attempts this user has had
    ''' </summary>
    Private mintAttempts As Integer

    ''' <summary>
    ''' #917895-Item Specific Change Password
    ''' We need a type variable to keep track of which type of change the form should
    ''' consider
    ''' </summary>
    Private mstrType As String

    ''' <summary>
    '''#917895-Item Specific Change Password
    ''' The current password (may be blank)
    ''' </summary>
    Private mstrCurrentPassword As String

    ''' <summary>
    ''' Don't check current password if passed to form
    ''' </summary>
    Private mblnCheckPreviousPassword As Boolean

    ''' <summary>
    ''' Specify if the passed in value is a hash value (if it came from the database as a hashed value, or implictly from a CreateHash call)
    ''' </summary>
    Private mblnCurrentValueHashed As Boolean

#End Region
#Region "Properties"
    ''' <summary>
    ''' Return a hash of the password typed in
    ''' </summary>
    Public ReadOnly Property Password() As String
        Get
            'The hash of the password
            Password = SecurityUtilities.CreateHashFromPassword(txtPasswd.Text)
        End Get
    End Property

    ''' <summary>
    ''' Return the password typed in, unhashed
    ''' </summary>
    Public ReadOnly Property PasswordUnhashed() As String
        Get
            ' Unlike the old password, the new one is not trimmed, and Password hashes this same
            ' untrimmed text.
            PasswordUnhashed = txtPasswd.Text
        End Get
    End Property
    ''' <summary>
    ''' Return or set the AllowChangePassword
    ''' </summary>
    Public Property AllowChangePassword() As Boolean
        Get
            AllowChangePassword = mblnAllowChangePassword
        End Get
        Set(ByVal Value As Boolean)
            mblnAllowChangePassword = Value
        End Set
    End Property
#End Region
#Region "Events"

    ''' <summary>
    ''' Designer-only constructor; callers must use one that sets the change type.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Constructor (Form_Load emulator for Item Specific password change)
    ''' </summary>
    Sub New(ByRef pobjSPFWindowsFormsClient As SPFWindowsClient, ByVal pstrType As String)
        MyBase.New(pobjSPFWindowsFormsClient)
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        mstrType = pstrType
        mblnAllowChangePassword = True
        mintAttempts = 0

        ' Replaces the help topic set in the designer.
        Me.HelpTopicID = 918074

        'Which type?
        If mstrType = "ChangeUserPassword" Then
            Me.Text = SPFResources.GetString(7083)
            lblOldPasswd.Text = SPFResources.GetStringWithColon(7122)
            lblPasswd.Text = SPFResources.GetStringWithColon(7121)
            lblPasswdC.Text = SPFResources.GetStringWithColon(7024)
            lblUsername.Text = SPFResources.GetStringWithColon(7258)
            cmdCancel.Text = SPFResources.GetString(7080)
            cmdOK.Text = SPFResources.GetString(7166)
            'User Name
            txtUsername.Text = Me.SPFWindowsClient.SPFSession.User.IObject.Name
            'Blank the passwd fields
            txtOldPasswd.Text = ""
            txtPasswd.Text = ""
            txtPasswdc.Text = ""
        Else
            lblUsername.Visible = False
            txtUsername.Visible = False
            lblOldPasswd.Visible = False
            txtOldPasswd.Visible = False
            ' Compacts the form once the user name and old password rows are hidden.
            Me.Height = 150
            Me.Text = SPFResources.GetStringWithParameters(7123, pstrType)
        End If
    End Sub

    ''' <summary>
    ''' Constructor alt (Form_Load emulator for item specific password change)
    ''' </summary>
    Sub New(ByVal pstrUserName As String, ByRef pstrCurrentPassword As String, ByVal pstrType As String, ByVal pblnCheckPreviousPassword As Boolean, ByVal pblnCurrentValueHashed As Boolean)
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        mstrType = pstrType
        mblnAllowChangePassword = True
        mintAttempts = 0

        ' Replaces the help topic set in the designer.
        Me.HelpTopicID = 918074

        mblnCheckPreviousPassword = pblnCheckPreviousPassword

        If mstrType = "ChangeSpecifiedUser" Then
            Me.Text = SPFResources.GetString(7083)
            txtUsername.Visible = False
            lblUsername.Text = ""

            If Not mblnCheckPreviousPassword Then
                ' These cells hold the user name and old password labels and boxes as placed in
                ' the designer; moving controls there changes what gets hidden.
                TableLayoutPanel1.GetControlFromPosition(1, 0).Visible = False
                TableLayoutPanel1.GetControlFromPosition(0, 0).Visible = False
                TableLayoutPanel1.GetControlFromPosition(1, 1).Visible = False
                TableLayoutPanel1.GetControlFromPosition(0, 1).Visible = False
            Else
                lblOldPasswd.Text = SPFResources.GetStringWithColon(7122)
            End If
            lblPasswd.Text = SPFResources.GetStringWithColon(7121)
            lblPasswdC.Text = SPFResources.GetStringWithColon(7024)
            cmdCancel.Text = SPFResources.GetString(7080)
            cmdOK.Text = SPFResources.GetString(7166)
            'User Name
            txtUsername.Text = pstrUserName
            ' Compared at OK either plain or as a hash, depending on pblnCurrentValueHashed.
            mstrCurrentPassword = pstrCurrentPassword
            'Blank the passwd fields
            txtOldPasswd.Text = ""
            txtPasswd.Text = ""
            txtPasswdc.Text = ""
        Else
            lblUsername.Visible = False
            txtUsername.Visible = False
            lblOldPasswd.Visible = False
            txtOldPasswd.Visible = False
            ' Compacts the form once the user name and old password rows are hidden.
            Me.Height = 150
            Me.Text = SPFResources.GetStringWithParameters(7123, pstrType)
        End If
        ' Only read when OK is clicked, so setting it after the layout code is enough.
        mblnCurrentValueHashed = pblnCurrentValueHashed
    End Sub

    '''<summary>
    ''' Don't allow the change
    '''</summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        mblnAllowChangePassword = False
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The user has clicked OK, check the old password and the confirmation of the new one
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' Reset on every click so a failure on an earlier click does not block a later correct
            ' entry.
            mblnAllowChangePassword = True

            'User Item Password #917970
            'Confirm the old password
            If mstrType = "ChangeUserPassword" Then
                ' The old password is hashed untrimmed, as the new one is, so leading or trailing
                ' spaces typed in it count.
                If SecurityUtilities.CreateHashFromPassword(txtOldPasswd.Text) <> Me.SPFWindowsClient.SPFSession.User.SPFPassword Then
                    mintAttempts = mintAttempts + 1
                    ' Attempts are counted across clicks and reset only in the constructor, so the
                    ' third wrong old password in one showing of the dialog closes it.
                    If mintAttempts >= 3 Then
                        MessageDialog.Show(6022, True, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        mblnAllowChangePassword = False
                        ' Going through the cancel handler makes the caller see
                        ' DialogResult.Cancel and AllowChangePassword False after the third
                        ' failure.
                        cmdCancel_Click(sender, e)
                        Exit Sub
                    Else
                        MessageDialog.Show(6023, True, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        'Blank the passwd field
                        txtOldPasswd.Text = ""
                        txtOldPasswd.Focus()
                        ' Execution falls through to the new-password check, so both warnings can
                        ' show on one click; this flag alone keeps the form open.
                        mblnAllowChangePassword = False
                    End If
                End If
            ElseIf mstrType = "ChangeSpecifiedUser" Then
                'ElseIf added for the #916644-Item specific password change                    
                If (mblnCheckPreviousPassword AndAlso (SecurityUtilities.CreateHashFromPassword(txtOldPasswd.Text.Trim) <> mstrCurrentPassword) AndAlso mblnCurrentValueHashed) _
                    OrElse (mblnCheckPreviousPassword AndAlso Not (txtOldPasswd.Text.Trim = mstrCurrentPassword OrElse mblnCurrentValueHashed)) Then
                    ' A try fails when checking is on and either the stored value is hashed and the
                    ' hash of the trimmed entry differs, or the stored value is plain and the
                    ' trimmed entry differs from it.
                    mintAttempts = mintAttempts + 1
                    If mintAttempts >= 3 Then
                        MessageDialog.Show(6022, True, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        mblnAllowChangePassword = False
                        cmdCancel_Click(sender, e)
                        Exit Sub
                    Else
                        MessageDialog.Show(6023, True, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        'Blank the passwd field
                        txtOldPasswd.Text = ""
                        txtOldPasswd.Focus()
                        mblnAllowChangePassword = False
                    End If
                End If
            End If

            'Confirm the new password
            If txtPasswd.Text <> txtPasswdc.Text Then
                ' The new password and its confirmation must match exactly, untrimmed and
                ' case-sensitive.
                MessageDialog.Show(6024, True, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                'Blank the passwd-boxes
                txtPasswd.Text = ""
                txtPasswdc.Text = ""
                txtPasswd.Focus()
                mblnAllowChangePassword = False
            End If


            ' Only reached as True when every check on this click passed.
            If mblnAllowChangePassword Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            Call ExceptionDialog.ShowException(ex, SPFWindowsClient)
            ' Keeps the dialog open after an error instead of letting the click close it.
            Me.DialogResult = DialogResult.None
        End Try
    End Sub

#End Region

End Class
End Namespace
