' Exposes the ISPFBusinessFile interface of a schema object as typed properties, each reading and
' writing a named entry in the inherited Properties collection, so every name string must match
' the schema exactly. The string getters go through GetPropertyDisplayString, while the setters
' write raw values with SetValue. IsHiddenFile works out visibility from the view and edit
' indicator flags.
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model
Imports System.IO

Namespace Schema.Interface
    Public Class ISPFBusinessFile

        Inherits InterfaceBase
        ''' <summary>
        ''' Registers this interface with its owning class object under the name "ISPFBusinessFile",
        ''' the same kind of key that Interfaces.Item lookups use, as in the ISPFFile property.
        ''' </summary>
        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFBusinessFile", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()
        End Sub
#Region "Properties"
        Public ReadOnly Property ISPFFile() As ISPFFile
            Get

                ' Looks up the sibling ISPFFile interface on the same underlying object each time
                ' instead of keeping its own reference.
                Return Me.IObject.Interfaces.Item("ISPFFile")
            End Get

        End Property

        Public Property SPFEditInd() As Boolean
            Get
                Return Me.Properties.Item("SPFEditInd").ToBoolean
            End Get
            Set(ByVal Value As Boolean)
                Me.Properties.Item("SPFEditInd").SetValue(Value)
            End Set
        End Property

        Public Property SPFIsFileCheckedOut() As Boolean
            Get
                Return Me.Properties.Item("SPFIsFileCheckedOut").ToBoolean
            End Get
            Set(ByVal Value As Boolean)
                Me.Properties.Item("SPFIsFileCheckedOut").SetValue(Value)
            End Set
        End Property

        Public Property SPFViewInd() As Boolean
            Get
                Return Me.Properties.Item("SPFViewInd").ToBoolean
            End Get
            Set(ByVal Value As Boolean)
                Me.Properties.Item("SPFViewInd").SetValue(Value)
            End Set
        End Property

        Public Property SPFLocalDirectory() As String
            Get
                Return Me.GetPropertyDisplayString("SPFLocalDirectory")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("SPFLocalDirectory").SetValue(Value)
            End Set
        End Property

        Public Property SPFLocalFileName() As String
            Get
                Return Me.GetPropertyDisplayString("SPFLocalFileName")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("SPFLocalFileName").SetValue(Value)
            End Set
        End Property

        Public Property SPFRemoteFileName() As String
            Get
                Return Me.GetPropertyDisplayString("SPFRemoteFileName")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("SPFRemoteFileName").SetValue(Value)
            End Set
        End Property

#End Region
        Public Function IsHiddenFile() As Boolean
            ' A file counts as hidden only when neither viewing nor editing is allowed. For
            ' example, ViewInd False with EditInd True gives False (visible), and both False gives
            ' True (hidden).
            Return If(SPFViewInd = True OrElse SPFEditInd = True, False, True)

        End Function
        Private mnodFileInfo As FileInfo
    End Class
End Namespace
