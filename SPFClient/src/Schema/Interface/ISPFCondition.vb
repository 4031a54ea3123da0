' Exposes the definition text of a condition object and reaches the methods linked to it through
' the end-2 side of its SPFConditionMethods relationships.
Imports SPF.Client.Schema.Model

Namespace Schema.Interface
Public Class ISPFCondition
    Inherits InterfaceBase

#Region " Constructor and Initialise "

    Public Sub New(ByVal pobjParent As ClassBase)
        MyBase.New("ISPFCondition", pobjParent)
    End Sub

    Protected Overrides Sub OnInitialiseProperties()

    End Sub

#End Region

    Public Property SPFConditionDefn() As String
        Get
            Return GetPropertyDisplayString("SPFConditionDefn")
        End Get
        Set(strValue As String)
            Properties("SPFConditionDefn").SetValue(strValue)
        End Set
    End Property

    Public Function GetMethods() As Collection.IObjectDictionary
        Return IObject.GetEnd1Relationships.GetRels("SPFConditionMethods").GetEnd2s
    End Function

End Class
End Namespace
