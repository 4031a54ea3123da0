Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserLogin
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
    Private WithEvents mobjToolTip As System.Windows.Forms.ToolTip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UserLogin))
        Me.mobjToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.grpInfo = New System.Windows.Forms.GroupBox()
        Me.cmdOptions = New System.Windows.Forms.Button()
        Me.tlpEditOptionsPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.chkSSL = New System.Windows.Forms.CheckBox()
        Me.chkTrusted = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.cboServer = New System.Windows.Forms.ComboBox()
        Me.lblLabels0 = New System.Windows.Forms.Label()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblLabels1 = New System.Windows.Forms.Label()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.tlpEditButtonsPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.cmdNew = New System.Windows.Forms.Button()
        Me.cmdEdit = New System.Windows.Forms.Button()
        Me.tlpButtonPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.grpInfo.SuspendLayout()
        Me.tlpEditOptionsPanel.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.tlpEditButtonsPanel.SuspendLayout()
        Me.tlpButtonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpInfo
        '
        resources.ApplyResources(Me.grpInfo, "grpInfo")
        Me.grpInfo.Controls.Add(Me.cmdOptions)
        Me.grpInfo.Controls.Add(Me.tlpEditOptionsPanel)
        Me.grpInfo.Controls.Add(Me.TableLayoutPanel1)
        Me.grpInfo.Controls.Add(Me.tlpEditButtonsPanel)
        Me.grpInfo.Name = "grpInfo"
        Me.grpInfo.TabStop = False
        '
        'cmdOptions
        '
        resources.ApplyResources(Me.cmdOptions, "cmdOptions")
        Me.cmdOptions.MinimumSize = New System.Drawing.Size(75, 23)
        Me.cmdOptions.Name = "cmdOptions"
        Me.cmdOptions.UseVisualStyleBackColor = True
        '
        'tlpEditOptionsPanel
        '
        resources.ApplyResources(Me.tlpEditOptionsPanel, "tlpEditOptionsPanel")
        Me.tlpEditOptionsPanel.Controls.Add(Me.chkSSL, 0, 0)
        Me.tlpEditOptionsPanel.Controls.Add(Me.chkTrusted, 0, 1)
        Me.tlpEditOptionsPanel.Name = "tlpEditOptionsPanel"
        '
        'chkSSL
        '
        resources.ApplyResources(Me.chkSSL, "chkSSL")
        Me.chkSSL.Name = "chkSSL"
        Me.chkSSL.UseVisualStyleBackColor = True
        '
        'chkTrusted
        '
        resources.ApplyResources(Me.chkTrusted, "chkTrusted")
        Me.chkTrusted.Checked = True
        Me.chkTrusted.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTrusted.Name = "chkTrusted"
        Me.chkTrusted.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.cboServer, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblLabels0, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblServer, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblLabels1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.txtUserName, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.txtPassword, 1, 1)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'cboServer
        '
        resources.ApplyResources(Me.cboServer, "cboServer")
        Me.cboServer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboServer.Name = "cboServer"
        '
        'lblLabels0
        '
        resources.ApplyResources(Me.lblLabels0, "lblLabels0")
        Me.lblLabels0.BackColor = System.Drawing.SystemColors.Control
        Me.lblLabels0.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLabels0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLabels0.Name = "lblLabels0"
        Me.lblLabels0.Tag = "&User Name:"
        '
        'lblServer
        '
        resources.ApplyResources(Me.lblServer, "lblServer")
        Me.lblServer.BackColor = System.Drawing.SystemColors.Control
        Me.lblServer.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblServer.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Tag = ""
        '
        'lblLabels1
        '
        resources.ApplyResources(Me.lblLabels1, "lblLabels1")
        Me.lblLabels1.BackColor = System.Drawing.SystemColors.Control
        Me.lblLabels1.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLabels1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLabels1.Name = "lblLabels1"
        Me.lblLabels1.Tag = "&Password:"
        '
        'txtUserName
        '
        resources.ApplyResources(Me.txtUserName, "txtUserName")
        Me.txtUserName.Name = "txtUserName"
        '
        'txtPassword
        '
        resources.ApplyResources(Me.txtPassword, "txtPassword")
        Me.txtPassword.Name = "txtPassword"
        '
        'tlpEditButtonsPanel
        '
        resources.ApplyResources(Me.tlpEditButtonsPanel, "tlpEditButtonsPanel")
        Me.tlpEditButtonsPanel.Controls.Add(Me.cmdNew, 1, 0)
        Me.tlpEditButtonsPanel.Controls.Add(Me.cmdEdit, 0, 0)
        Me.tlpEditButtonsPanel.Name = "tlpEditButtonsPanel"
        '
        'cmdNew
        '
        resources.ApplyResources(Me.cmdNew, "cmdNew")
        Me.cmdNew.Name = "cmdNew"
        Me.cmdNew.UseVisualStyleBackColor = True
        '
        'cmdEdit
        '
        resources.ApplyResources(Me.cmdEdit, "cmdEdit")
        Me.cmdEdit.Name = "cmdEdit"
        Me.cmdEdit.UseVisualStyleBackColor = True
        '
        'tlpButtonPanel
        '
        resources.ApplyResources(Me.tlpButtonPanel, "tlpButtonPanel")
        Me.tlpButtonPanel.Controls.Add(Me.cmdCancel, 0, 0)
        Me.tlpButtonPanel.Controls.Add(Me.cmdOK, 0, 0)
        Me.tlpButtonPanel.Name = "tlpButtonPanel"
        '
        'cmdCancel
        '
        resources.ApplyResources(Me.cmdCancel, "cmdCancel")
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        resources.ApplyResources(Me.cmdOK, "cmdOK")
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'UserLogin
        '
        Me.AcceptButton = Me.cmdOK
        Me.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.cmdCancel
        Me.Controls.Add(Me.tlpButtonPanel)
        Me.Controls.Add(Me.grpInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpTopicID = 918091
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UserLogin"
        Me.grpInfo.ResumeLayout(False)
        Me.grpInfo.PerformLayout()
        Me.tlpEditOptionsPanel.ResumeLayout(False)
        Me.tlpEditOptionsPanel.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.tlpEditButtonsPanel.ResumeLayout(False)
        Me.tlpEditButtonsPanel.PerformLayout()
        Me.tlpButtonPanel.ResumeLayout(False)
        Me.tlpButtonPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents grpInfo As System.Windows.Forms.GroupBox
    Friend WithEvents cboServer As System.Windows.Forms.ComboBox
    Friend WithEvents tlpButtonPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents lblServer As System.Windows.Forms.Label
    Public WithEvents txtUserName As System.Windows.Forms.TextBox
    Public WithEvents lblLabels1 As System.Windows.Forms.Label
    Public WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents cmdEdit As System.Windows.Forms.Button
    Friend WithEvents tlpEditButtonsPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents chkSSL As System.Windows.Forms.CheckBox
    Friend WithEvents cmdOptions As System.Windows.Forms.Button
    Friend WithEvents chkTrusted As System.Windows.Forms.CheckBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpEditOptionsPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents cmdNew As System.Windows.Forms.Button
    Public WithEvents lblLabels0 As System.Windows.Forms.Label
End Class
End Namespace
