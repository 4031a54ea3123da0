Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Classes
Imports SPF.Client.Schema.Constants

Namespace Schema.Interface
    Public Class ISPFGroupNode
        Inherits InterfaceBase

        ''' <summary>
        ''' Creates a new ISPFGroupNode interface.
        ''' </summary>        
        ''' <remarks>This interface is used to undertake driving activities within the core states of the client.</remarks>
        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFGroupNode", pobjParent)
        End Sub

        ''' <summary>
        ''' No schema properties are registered; DisplayName is held outside the Properties
        ''' collection.
        ''' </summary>
        Protected Overrides Sub OnInitialiseProperties()
        End Sub

        ''' <summary>
        ''' Lives only in memory on this instance. It is not read from or written to the object's
        ''' properties, so it starts as Nothing.
        ''' </summary>
        Private mstrDisplayName As String

        ''' <summary>
        ''' Gets or sets the name of the object.
        ''' </summary>
        Public Property DisplayName() As String
            Get
                Return mstrDisplayName
            End Get
            Set(ByVal value As String)
                mstrDisplayName = value
            End Set
        End Property

    End Class
End Namespace
