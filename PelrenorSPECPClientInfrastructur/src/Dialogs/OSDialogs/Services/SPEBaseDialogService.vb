Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.OSDialogs.Interfaces

Namespace Dialogs.OSDialogs.Services

    ''' <summary>
    ''' Dialog Base Service
    ''' Base class for the Dialog Services
    ''' </summary>

    Public MustInherit Class SPEBaseDialogService
        Implements ISPEBaseDialogService

#Region "Fields"
        ''' <summary>
        ''' These hold the dialog inputs before Browse and its results afterwards. Each Browse
        ''' copies them into a new dialog, so they carry over between calls on the same instance.
        ''' </summary>
        Private mstrDefaultExt As String
        Private mstrDirectory As String
        Private mstrFilter As String
        Private mstrFileName As String
#End Region

        ''' <summary>
        ''' Brings up the Dialog
        ''' </summary>
        Public MustOverride Function Browse() As Windows.Forms.DialogResult Implements ISPEBaseDialogService.Browse

#Region "Properties"

        ''' <summary>
        ''' Gets or sets the initial directory
        ''' </summary>
        ''' <value>Gets or sets the initial directory</value>
        ''' <returns>Gets the initial directory</returns>
        Public Property Directory As String Implements ISPEBaseDialogService.Directory
            Get
                ' The setter parameter has the same name as the field and hides it inside the
                ' setter.
                Return mstrDirectory
            End Get
            Set(ByVal mstrDirectory As String)
                ' The Me prefix is required here. Without it the value would be assigned to the
                ' parameter and the field would never change.
                Me.mstrDirectory = mstrDirectory
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Filename
        ''' </summary>
        ''' <value>Gets or sets the Filename</value>
        ''' <returns>Gets the Filename</returns>

        Public Property FileName As String Implements ISPEBaseDialogService.FileName
            Get
                Return mstrFileName
            End Get
            Set(ByVal mstrFileName As String)
                ' The Me prefix is required for the same reason as in Directory: the parameter
                ' hides the field.
                Me.mstrFileName = mstrFileName
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the defaultExt
        ''' </summary>
        ''' <value>Gets or sets the defaultExt</value>
        ''' <returns>Gets the defaultExt</returns>
        Public Property DefaultExt As String Implements ISPEBaseDialogService.DefaultExt
            Get
                Return mstrDefaultExt
            End Get
            Set(pstrDefaultExt As String)
                mstrDefaultExt = pstrDefaultExt
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Filter
        ''' </summary>
        ''' <value>Gets or sets the Filter</value>
        ''' <returns>Gets the Filter</returns>
        Public Property Filter As String Implements ISPEBaseDialogService.Filter
            Get
                ' This string is passed unchanged to the Windows Forms dialog. That dialog rejects
                ' a string not made of "description|pattern" pairs with an ArgumentException,
                ' raised during Browse.
                Return mstrFilter
            End Get
            Set(pstrFilter As String)
                mstrFilter = pstrFilter
            End Set
        End Property

#End Region

    End Class
End Namespace
