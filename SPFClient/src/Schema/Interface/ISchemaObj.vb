' Wraps an object's ISchemaObj interface to expose its DisplayName; reading it goes through the
' display-string helper, while setting it stores the given text.
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model

Namespace Schema.Interface

    ''' <summary>
    ''' ISchemaObj is a schema item only
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ISchemaObj
        Inherits InterfaceBase

        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISchemaObj", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

#Region " Properties "

        Public Property DisplayName() As String
            Get
                Return GetPropertyDisplayString("DisplayName")
            End Get
            Set(ByVal Value As String)
                Properties("DisplayName").SetValue(Value)
            End Set
        End Property

#End Region 'Properties

    End Class


End Namespace
