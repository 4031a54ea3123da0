' Pairs a method object with the parent object it is offered for, and collects any additional
' objects added for multi-selection. The collection is created from the method's session.
Option Explicit On
Option Strict On

Namespace Schema.Model
    Public Class SPFMethodForRole
        Private mobjParentObject As SPF.Client.Schema.Interface.IObject
        Private mobjSPFMethod As SPF.Client.Schema.Interface.ISPFMethod
        Private mobjMultiSelectObjects As SPF.Client.Schema.Collection.ObjectDictionary

        Public Sub New(ByVal pobjSPFMethod As SPF.Client.Schema.Interface.ISPFMethod, ByVal pobjParentObject As SPF.Client.Schema.Interface.IObject)
            mobjSPFMethod = pobjSPFMethod
            mobjParentObject = pobjParentObject
            ' The method must not be Nothing, because its session is read to create the
            ' dictionary.
            mobjMultiSelectObjects = New SPF.Client.Schema.Collection.ObjectDictionary(mobjSPFMethod.IObject.SPFSession)
        End Sub

        Public ReadOnly Property SPFMethod() As SPF.Client.Schema.Interface.ISPFMethod
            Get
                Return mobjSPFMethod
            End Get

        End Property

        Public ReadOnly Property ParentObject() As SPF.Client.Schema.Interface.IObject
            Get
                Return mobjParentObject
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing rather than an empty dictionary, so callers get Nothing until
        ''' AddMultiSelectObject has run at least once.
        ''' </summary>
        Public ReadOnly Property MultiSelectObjects() As SPF.Client.Schema.Collection.ObjectDictionary
            Get
                If mobjMultiSelectObjects.Count = 0 Then Return Nothing
                Return mobjMultiSelectObjects
            End Get
        End Property

        Public Sub AddMultiSelectObject(ByVal pobjValue As SPF.Client.Schema.Interface.IObject)
            mobjMultiSelectObjects.Add(pobjValue)
        End Sub
    End Class
End Namespace
