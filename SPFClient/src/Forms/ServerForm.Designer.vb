Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ServerForm
    Inherits SPF.Client.Forms.BaseForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents grpInfo As System.Windows.Forms.GroupBox
    Friend WithEvents cmdValidate As System.Windows.Forms.Button
    Friend WithEvents chkTrusted As System.Windows.Forms.CheckBox
    Friend WithEvents chkSSL As System.Windows.Forms.CheckBox
    Private WithEvents cmdDelete As System.Windows.Forms.Button
    Private WithEvents lblWebDirectory As System.Windows.Forms.Label
    Private WithEvents txtWebDirectory As System.Windows.Forms.TextBox
    Private WithEvents lblWebHost As System.Windows.Forms.Label
    Private WithEvents txtWebHost As System.Windows.Forms.TextBox
    Private WithEvents lblName As System.Windows.Forms.Label
    Private WithEvents txtServerName As System.Windows.Forms.TextBox
    Friend WithEvents tlpServerDetails As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpDeleteValidate As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpSecurityDetails As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpButtons As System.Windows.Forms.TableLayoutPanel
    Public WithEvents cmdOK As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.grpInfo = New System.Windows.Forms.GroupBox()
        Me.tlpSecurityDetails = New System.Windows.Forms.TableLayoutPanel()
        Me.chkSSL = New System.Windows.Forms.CheckBox()
        Me.chkTrusted = New System.Windows.Forms.CheckBox()
        Me.tlpDeleteValidate = New System.Windows.Forms.TableLayoutPanel()
        Me.cmdDelete = New System.Windows.Forms.Button()
        Me.cmdValidate = New System.Windows.Forms.Button()
        Me.tlpServerDetails = New System.Windows.Forms.TableLayoutPanel()
        Me.txtServerName = New System.Windows.Forms.TextBox()
        Me.txtWebDirectory = New System.Windows.Forms.TextBox()
        Me.txtWebHost = New System.Windows.Forms.TextBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.lblWebHost = New System.Windows.Forms.Label()
        Me.lblWebDirectory = New System.Windows.Forms.Label()
        Me.tlpButtons = New System.Windows.Forms.TableLayoutPanel()
        Me.grpInfo.SuspendLayout()
        Me.tlpSecurityDetails.SuspendLayout()
        Me.tlpDeleteValidate.SuspendLayout()
        Me.tlpServerDetails.SuspendLayout()
        Me.tlpButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.AutoSize = True
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(84, 4)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Tag = "Cancel"
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.AutoSize = True
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(3, 4)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 11
        Me.cmdOK.Tag = "OK"
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'grpInfo
        '
        Me.grpInfo.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.grpInfo.Controls.Add(Me.tlpSecurityDetails)
        Me.grpInfo.Controls.Add(Me.tlpDeleteValidate)
        Me.grpInfo.Controls.Add(Me.tlpServerDetails)
        Me.grpInfo.Location = New System.Drawing.Point(4, -1)
        Me.grpInfo.Name = "grpInfo"
        Me.grpInfo.Size = New System.Drawing.Size(316, 189)
        Me.grpInfo.TabIndex = 8
        Me.grpInfo.TabStop = False
        '
        'tlpSecurityDetails
        '
        Me.tlpSecurityDetails.AutoSize = True
        Me.tlpSecurityDetails.ColumnCount = 1
        Me.tlpSecurityDetails.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpSecurityDetails.Controls.Add(Me.chkSSL, 0, 0)
        Me.tlpSecurityDetails.Controls.Add(Me.chkTrusted, 0, 1)
        Me.tlpSecurityDetails.Location = New System.Drawing.Point(8, 105)
        Me.tlpSecurityDetails.Name = "tlpSecurityDetails"
        Me.tlpSecurityDetails.RowCount = 2
        Me.tlpSecurityDetails.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpSecurityDetails.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpSecurityDetails.Size = New System.Drawing.Size(75, 49)
        Me.tlpSecurityDetails.TabIndex = 32
        '
        'chkSSL
        '
        Me.chkSSL.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkSSL.AutoSize = True
        Me.chkSSL.Location = New System.Drawing.Point(3, 3)
        Me.chkSSL.Name = "chkSSL"
        Me.chkSSL.Size = New System.Drawing.Size(69, 17)
        Me.chkSSL.TabIndex = 7
        Me.chkSSL.Text = "SSL"
        Me.chkSSL.UseVisualStyleBackColor = True
        '
        'chkTrusted
        '
        Me.chkTrusted.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkTrusted.AutoSize = True
        Me.chkTrusted.Checked = True
        Me.chkTrusted.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTrusted.Location = New System.Drawing.Point(3, 28)
        Me.chkTrusted.Name = "chkTrusted"
        Me.chkTrusted.Size = New System.Drawing.Size(69, 17)
        Me.chkTrusted.TabIndex = 8
        Me.chkTrusted.Text = "Trusted"
        Me.chkTrusted.UseVisualStyleBackColor = True
        '
        'tlpDeleteValidate
        '
        Me.tlpDeleteValidate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpDeleteValidate.AutoSize = True
        Me.tlpDeleteValidate.ColumnCount = 2
        Me.tlpDeleteValidate.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpDeleteValidate.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpDeleteValidate.Controls.Add(Me.cmdDelete, 0, 0)
        Me.tlpDeleteValidate.Controls.Add(Me.cmdValidate, 1, 0)
        Me.tlpDeleteValidate.Location = New System.Drawing.Point(151, 152)
        Me.tlpDeleteValidate.Name = "tlpDeleteValidate"
        Me.tlpDeleteValidate.RowCount = 1
        Me.tlpDeleteValidate.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpDeleteValidate.Size = New System.Drawing.Size(162, 31)
        Me.tlpDeleteValidate.TabIndex = 31
        '
        'cmdDelete
        '
        Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDelete.AutoSize = True
        Me.cmdDelete.DialogResult = System.Windows.Forms.DialogResult.Abort
        Me.cmdDelete.Location = New System.Drawing.Point(3, 4)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(75, 23)
        Me.cmdDelete.TabIndex = 9
        Me.cmdDelete.Text = "Delete"
        '
        'cmdValidate
        '
        Me.cmdValidate.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdValidate.AutoSize = True
        Me.cmdValidate.Location = New System.Drawing.Point(84, 4)
        Me.cmdValidate.Name = "cmdValidate"
        Me.cmdValidate.Size = New System.Drawing.Size(75, 23)
        Me.cmdValidate.TabIndex = 10
        Me.cmdValidate.Text = "Validate"
        Me.cmdValidate.UseVisualStyleBackColor = True
        '
        'tlpServerDetails
        '
        Me.tlpServerDetails.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpServerDetails.AutoSize = True
        Me.tlpServerDetails.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpServerDetails.ColumnCount = 2
        Me.tlpServerDetails.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpServerDetails.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpServerDetails.Controls.Add(Me.txtServerName, 1, 0)
        Me.tlpServerDetails.Controls.Add(Me.txtWebDirectory, 1, 2)
        Me.tlpServerDetails.Controls.Add(Me.txtWebHost, 1, 1)
        Me.tlpServerDetails.Controls.Add(Me.lblName, 0, 0)
        Me.tlpServerDetails.Controls.Add(Me.lblWebHost, 0, 1)
        Me.tlpServerDetails.Controls.Add(Me.lblWebDirectory, 0, 2)
        Me.tlpServerDetails.Location = New System.Drawing.Point(8, 11)
        Me.tlpServerDetails.Name = "tlpServerDetails"
        Me.tlpServerDetails.RowCount = 3
        Me.tlpServerDetails.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlpServerDetails.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlpServerDetails.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlpServerDetails.Size = New System.Drawing.Size(303, 78)
        Me.tlpServerDetails.TabIndex = 30
        '
        'txtServerName
        '
        Me.txtServerName.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtServerName.Location = New System.Drawing.Point(82, 3)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.Size = New System.Drawing.Size(218, 20)
        Me.txtServerName.TabIndex = 2
        '
        'txtWebDirectory
        '
        Me.txtWebDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtWebDirectory.Location = New System.Drawing.Point(82, 55)
        Me.txtWebDirectory.Name = "txtWebDirectory"
        Me.txtWebDirectory.Size = New System.Drawing.Size(218, 20)
        Me.txtWebDirectory.TabIndex = 6
        '
        'txtWebHost
        '
        Me.txtWebHost.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtWebHost.Location = New System.Drawing.Point(82, 29)
        Me.txtWebHost.Name = "txtWebHost"
        Me.txtWebHost.Size = New System.Drawing.Size(218, 20)
        Me.txtWebHost.TabIndex = 4
        '
        'lblName
        '
        Me.lblName.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(3, 6)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(73, 13)
        Me.lblName.TabIndex = 1
        Me.lblName.Text = "&Name"
        '
        'lblWebHost
        '
        Me.lblWebHost.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblWebHost.AutoSize = True
        Me.lblWebHost.Location = New System.Drawing.Point(3, 32)
        Me.lblWebHost.Name = "lblWebHost"
        Me.lblWebHost.Size = New System.Drawing.Size(73, 13)
        Me.lblWebHost.TabIndex = 3
        Me.lblWebHost.Text = "Web &host"
        '
        'lblWebDirectory
        '
        Me.lblWebDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblWebDirectory.AutoSize = True
        Me.lblWebDirectory.Location = New System.Drawing.Point(3, 58)
        Me.lblWebDirectory.Name = "lblWebDirectory"
        Me.lblWebDirectory.Size = New System.Drawing.Size(73, 13)
        Me.lblWebDirectory.TabIndex = 5
        Me.lblWebDirectory.Text = "Web &directory"
        '
        'tlpButtons
        '
        Me.tlpButtons.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpButtons.AutoSize = True
        Me.tlpButtons.ColumnCount = 2
        Me.tlpButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpButtons.Controls.Add(Me.cmdOK, 0, 0)
        Me.tlpButtons.Controls.Add(Me.cmdCancel, 1, 0)
        Me.tlpButtons.Location = New System.Drawing.Point(158, 194)
        Me.tlpButtons.Name = "tlpButtons"
        Me.tlpButtons.RowCount = 1
        Me.tlpButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpButtons.Size = New System.Drawing.Size(162, 31)
        Me.tlpButtons.TabIndex = 10
        '
        'ServerForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(323, 229)
        Me.Controls.Add(Me.tlpButtons)
        Me.Controls.Add(Me.grpInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpTopicID = 900045
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ServerForm"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.grpInfo.ResumeLayout(False)
        Me.grpInfo.PerformLayout()
        Me.tlpSecurityDetails.ResumeLayout(False)
        Me.tlpSecurityDetails.PerformLayout()
        Me.tlpDeleteValidate.ResumeLayout(False)
        Me.tlpDeleteValidate.PerformLayout()
        Me.tlpServerDetails.ResumeLayout(False)
        Me.tlpServerDetails.PerformLayout()
        Me.tlpButtons.ResumeLayout(False)
        Me.tlpButtons.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
