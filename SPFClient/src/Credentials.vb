''' <summary>
''' Code side of the Credentials form. Its designer part sets only the caption and font scaling.
''' It asks for the user name, password and domain with which to reach a server that is not
''' trusted; the fields are laid out here.
''' </summary>
Friend Class CredentialsForm

    Private ReadOnly mtxtUserName As New TextBox
    Private ReadOnly mtxtPassword As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly mtxtDomain As New TextBox

    Public Sub New(ByVal pobjServer As SPF.Client.Administration.SPFServer)
        InitializeComponent()
        Text = Text & " - " & pobjServer.Name
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Dim objLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(8), .AutoSize = True}
        Dim intRow As Integer = 0
        For Each objField As KeyValuePair(Of String, TextBox) In {New KeyValuePair(Of String, TextBox)("User name:", mtxtUserName),
                                                                  New KeyValuePair(Of String, TextBox)("Password:", mtxtPassword),
                                                                  New KeyValuePair(Of String, TextBox)("Domain:", mtxtDomain)}
            objLayout.Controls.Add(New Label With {.Text = objField.Key, .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, intRow)
            objField.Value.Width = 200
            objLayout.Controls.Add(objField.Value, 1, intRow)
            intRow += 1
        Next
        Dim cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Dim cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim objButtons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Dock = DockStyle.Fill}
        objButtons.Controls.AddRange({cmdCancel, cmdOK})
        objLayout.Controls.Add(objButtons, 0, intRow)
        objLayout.SetColumnSpan(objButtons, 2)
        Controls.Add(objLayout)
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    ''' <summary>
    ''' The credentials as entered.
    ''' </summary>
    Public ReadOnly Property NewCredentials() As System.Net.NetworkCredential
        Get
            Return New System.Net.NetworkCredential(mtxtUserName.Text, mtxtPassword.Text, mtxtDomain.Text)
        End Get
    End Property

End Class
