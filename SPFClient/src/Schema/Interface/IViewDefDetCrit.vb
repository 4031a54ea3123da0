' Exposes one view-definition criterion row as three string properties held in the base class's
' named property bag, plus a composed display line.
Namespace Schema.Interface
Public Class IViewDefDetCrit
    Inherits SPF.Client.Schema.Model.InterfaceBase

    Private mobjParentObject As SPF.Client.Schema.Interface.IObject
    Private mobjParentCollection As SPF.Client.Schema.Collection.IObjectDictionary

    Public Sub New(ByVal pobjParent As SPF.Client.Schema.Model.ClassBase)
        MyBase.New("IViewDefDetCrit", pobjParent)
    End Sub

    Protected Overrides Sub OnInitialiseProperties()
        ' no default properties
    End Sub

    Public Property [Operator]() As String
        Get
            ' Reads go through ToDisplayString and writes through SetValue, so no value is cached
            ' in this class itself.
            Return Properties("Operator").ToDisplayString
        End Get
        Set(ByVal value As String)
            Properties("Operator").SetValue(value)
        End Set
    End Property

    Public Property InputCriteria() As String
        Get
            Return Properties("InputCriteria").ToDisplayString
        End Get
        Set(ByVal value As String)
            Properties("InputCriteria").SetValue(value)
        End Set
    End Property

    Public Property AndOr() As String
        Get
            Return Properties("AndOr").ToDisplayString
        End Get
        Set(ByVal value As String)
            Properties("AndOr").SetValue(value)
        End Set
    End Property

    Public ReadOnly Property DisplayAs() As String
        Get
            ' Joins the three parts with single spaces, e.g. AndOr AND, Operator = and
            ' InputCriteria 5 give AND = 5; an empty AndOr leaves a leading space.
            Return AndOr & " " & [Operator] & " " & InputCriteria
        End Get
    End Property

End Class
End Namespace
