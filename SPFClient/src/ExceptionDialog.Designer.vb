Partial Class ExceptionDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents tblButtonPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents cmdShowErrorInBrowser As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents tblErrorPannel As System.Windows.Forms.TableLayoutPanel
    Private WithEvents pnlException As System.Windows.Forms.Panel
    Private WithEvents pnlMoreInformation As System.Windows.Forms.Panel
    Private WithEvents tvwExceptions As System.Windows.Forms.TreeView
    Private WithEvents splSplitter As System.Windows.Forms.Splitter
    Private WithEvents lvwDetail As System.Windows.Forms.ListView
    Private WithEvents lblOuterExceptionMessage As System.Windows.Forms.Label
    Private WithEvents chkShowMoreInfo As System.Windows.Forms.CheckBox
    Private WithEvents picErrorImage As System.Windows.Forms.PictureBox
    Friend WithEvents cmdSave As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExceptionDialog))
        Me.pnlException = New System.Windows.Forms.Panel()
        Me.cmdShowErrorInBrowser = New System.Windows.Forms.Button()
        Me.tblButtonPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.picErrorImage = New System.Windows.Forms.PictureBox()
        Me.pnlMoreInformation = New System.Windows.Forms.Panel()
        Me.lvwDetail = New System.Windows.Forms.ListView()
        Me.splSplitter = New System.Windows.Forms.Splitter()
        Me.tvwExceptions = New System.Windows.Forms.TreeView()
        Me.lblOuterExceptionMessage = New System.Windows.Forms.Label()
        Me.chkShowMoreInfo = New System.Windows.Forms.CheckBox()
        Me.tblErrorPannel = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlException.SuspendLayout()
        Me.tblButtonPanel.SuspendLayout()
        Me.tblErrorPannel.SuspendLayout()
        CType(Me.picErrorImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlMoreInformation.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlException
        '
        Me.pnlException.Controls.Add(Me.cmdShowErrorInBrowser)
        Me.pnlException.Controls.Add(Me.tblButtonPanel)
        Me.pnlException.Controls.Add(Me.tblErrorPannel)
        Me.pnlException.Controls.Add(Me.pnlMoreInformation)
        Me.pnlException.Controls.Add(Me.chkShowMoreInfo)
        Me.pnlException.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlException.Location = New System.Drawing.Point(0, 0)
        Me.pnlException.Name = "pnlException"
        Me.pnlException.Size = New System.Drawing.Size(600, 609)
        Me.pnlException.TabIndex = 6
        '
        'tblErrorPannel
        '
        Me.tblErrorPannel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tblErrorPannel.AutoSize = True
        Me.tblErrorPannel.ColumnCount = 2
        Me.tblErrorPannel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblErrorPannel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblErrorPannel.Controls.Add(Me.lblOuterExceptionMessage, 1, 0)
        Me.tblErrorPannel.Controls.Add(Me.picErrorImage, 0, 0)
        Me.tblErrorPannel.Location = New System.Drawing.Point(8, 3)
        Me.tblErrorPannel.Margin = New System.Windows.Forms.Padding(3, 3, 3, 7)
        Me.tblErrorPannel.Name = "tblErrorPannel"
        Me.tblErrorPannel.RowCount = 1
        Me.tblErrorPannel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblErrorPannel.Size = New System.Drawing.Size(584, 37)
        Me.tblErrorPannel.TabIndex = 15
        '
        'cmdShowErrorInBrowser
        '
        Me.cmdShowErrorInBrowser.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdShowErrorInBrowser.AutoSize = True
        Me.cmdShowErrorInBrowser.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdShowErrorInBrowser.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdShowErrorInBrowser.Location = New System.Drawing.Point(8, 577)
        Me.cmdShowErrorInBrowser.Name = "cmdShowErrorInBrowser"
        Me.cmdShowErrorInBrowser.Size = New System.Drawing.Size(97, 23)
        Me.cmdShowErrorInBrowser.TabIndex = 13
        Me.cmdShowErrorInBrowser.Text = "Show &Html Error"
        Me.cmdShowErrorInBrowser.Visible = False
        '
        'tblButtonPanel
        '
        Me.tblButtonPanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tblButtonPanel.AutoSize = True
        Me.tblButtonPanel.ColumnCount = 2
        Me.tblButtonPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tblButtonPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tblButtonPanel.Controls.Add(Me.cmdSave, 0, 0)
        Me.tblButtonPanel.Controls.Add(Me.cmdOk, 1, 0)
        Me.tblButtonPanel.Location = New System.Drawing.Point(435, 571)
        Me.tblButtonPanel.Name = "tblButtonPanel"
        Me.tblButtonPanel.RowCount = 1
        Me.tblButtonPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblButtonPanel.Size = New System.Drawing.Size(162, 35)
        Me.tblButtonPanel.TabIndex = 14
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.AutoSize = True
        Me.cmdSave.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdSave.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdSave.Location = New System.Drawing.Point(3, 6)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(75, 23)
        Me.cmdSave.TabIndex = 12
        Me.cmdSave.Text = "&Save"
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.AutoSize = True
        Me.cmdOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOk.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdOk.Location = New System.Drawing.Point(84, 6)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(75, 23)
        Me.cmdOk.TabIndex = 0
        Me.cmdOk.Text = "OK"
        '
        'picErrorImage
        '
        Me.picErrorImage.Image = CType(resources.GetObject("picErrorImage.Image"), System.Drawing.Image)
        Me.picErrorImage.Location = New System.Drawing.Point(3, 3)
        Me.picErrorImage.Name = "picErrorImage"
        Me.picErrorImage.Size = New System.Drawing.Size(32, 32)
        Me.picErrorImage.TabIndex = 11
        Me.picErrorImage.TabStop = False
        '
        'pnlMoreInformation
        '
        Me.pnlMoreInformation.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlMoreInformation.Controls.Add(Me.lvwDetail)
        Me.pnlMoreInformation.Controls.Add(Me.splSplitter)
        Me.pnlMoreInformation.Controls.Add(Me.tvwExceptions)
        Me.pnlMoreInformation.Location = New System.Drawing.Point(8, 46)
        Me.pnlMoreInformation.Name = "pnlMoreInformation"
        Me.pnlMoreInformation.Size = New System.Drawing.Size(584, 488)
        Me.pnlMoreInformation.TabIndex = 9
        '
        'lvwDetail
        '
        Me.lvwDetail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvwDetail.Location = New System.Drawing.Point(219, 0)
        Me.lvwDetail.Name = "lvwDetail"
        Me.lvwDetail.Size = New System.Drawing.Size(365, 488)
        Me.lvwDetail.TabIndex = 3
        Me.lvwDetail.UseCompatibleStateImageBehavior = False
        Me.lvwDetail.View = System.Windows.Forms.View.Details
        '
        'splSplitter
        '
        Me.splSplitter.Location = New System.Drawing.Point(216, 0)
        Me.splSplitter.Name = "splSplitter"
        Me.splSplitter.Size = New System.Drawing.Size(3, 488)
        Me.splSplitter.TabIndex = 2
        Me.splSplitter.TabStop = False
        '
        'tvwExceptions
        '
        Me.tvwExceptions.Dock = System.Windows.Forms.DockStyle.Left
        Me.tvwExceptions.Location = New System.Drawing.Point(0, 0)
        Me.tvwExceptions.Name = "tvwExceptions"
        Me.tvwExceptions.Size = New System.Drawing.Size(216, 488)
        Me.tvwExceptions.TabIndex = 1
        '
        'lblOuterExceptionMessage
        '
        Me.lblOuterExceptionMessage.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOuterExceptionMessage.Location = New System.Drawing.Point(42, 3)
        Me.lblOuterExceptionMessage.Margin = New System.Windows.Forms.Padding(3)
        Me.lblOuterExceptionMessage.Name = "lblOuterExceptionMessage"
        Me.lblOuterExceptionMessage.Padding = New System.Windows.Forms.Padding(2)
        Me.lblOuterExceptionMessage.Size = New System.Drawing.Size(539, 31)
        Me.lblOuterExceptionMessage.TabIndex = 8
        Me.lblOuterExceptionMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkShowMoreInfo
        '
        Me.chkShowMoreInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkShowMoreInfo.AutoSize = True
        Me.chkShowMoreInfo.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkShowMoreInfo.Location = New System.Drawing.Point(8, 552)
        Me.chkShowMoreInfo.Name = "chkShowMoreInfo"
        Me.chkShowMoreInfo.Size = New System.Drawing.Size(141, 18)
        Me.chkShowMoreInfo.TabIndex = 7
        Me.chkShowMoreInfo.Text = "Show More Information"
        '
        'ExceptionDialog
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(600, 609)
        Me.Controls.Add(Me.pnlException)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "ExceptionDialog"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SmartPlant Foundation Error"
        Me.TopMost = True
        Me.pnlException.ResumeLayout(False)
        Me.pnlException.PerformLayout()
        Me.tblErrorPannel.ResumeLayout(False)
        Me.tblButtonPanel.ResumeLayout(False)
        Me.tblButtonPanel.PerformLayout()
        CType(Me.picErrorImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlMoreInformation.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
