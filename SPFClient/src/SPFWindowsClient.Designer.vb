<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SPFWindowsClient
    Inherits System.ComponentModel.Component

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)

    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents mimgSpfImageList As SPF.Client.Forms.SPFImageList
    Friend WithEvents mobjSpfConnection As SPF.Client.Administration.SPFConnection

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mobjSpfConnection = New SPF.Client.Administration.SPFConnection(Me.components)
        Me.mimgSpfImageList = New SPF.Client.Forms.SPFImageList(Me.components)
        CType(Me.mobjSpfConnection, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'mobjSpfConnection
        '
        Me.mobjSpfConnection.CalledFrom = "VBClient"
        Me.mobjSpfConnection.DebugLevel = 0
        Me.mobjSpfConnection.DebugLogDirectory = "c:\"
        Me.mobjSpfConnection.Sessions = Nothing
        '
        'mimgSpfImageList
        '
        Me.mimgSpfImageList.Bitmaps16x16Directory = "c:\"
        Me.mimgSpfImageList.SPFConnection = Me.mobjSpfConnection
        CType(Me.mobjSpfConnection, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub


End Class
