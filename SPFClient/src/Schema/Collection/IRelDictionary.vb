' Specializes the object dictionary contract for relationship objects. It adds a parent object,
' typed add, remove and contains for IRel values, retrieval of the objects at either end of the
' relationships, and lookups of relationships by definition UID and end UIDs.
Namespace Schema.Collection
    Public Interface IRelDictionary
        Inherits IObjectDictionary

        Overloads Sub AddRange(ByVal value As IRelDictionary)
        ReadOnly Property Parent() As SPF.Client.Schema.Interface.IObject

        ''' <summary>
        ''' Shadows hides the inherited IObject overloads of Add and Remove, so through an
        ''' IRelDictionary reference only IRel values can be passed to these names.
        ''' </summary>
        Shadows Sub Add(ByVal value As SPF.Client.Schema.Interface.IRel)
        Shadows Sub Remove(ByVal value As SPF.Client.Schema.Interface.IRel)
        Overloads Function Contains(ByVal value As SPF.Client.Schema.Interface.IRel) As Boolean

        Function GetEnd1s() As IObjectDictionary
        Function GetEnd1s(ByVal lobjTarget As IObjectDictionary) As IObjectDictionary
        Function GetEnd2s() As IObjectDictionary
        Function GetEnd2s(ByVal lobjTarget As IObjectDictionary) As IObjectDictionary

        Function GetRels(ByVal pstrDefUID As String) As IRelDictionary
        Function GetRels(ByVal pstrDefUID As String, ByVal ptypSource As SPF.Client.Schema.Collection.ExpandRelationSource) As IRelDictionary
        Function GetRels(ByVal pstrDefUID As String, ByVal ptypSource As SPF.Client.Schema.Collection.ExpandRelationSource, ByVal pstrColumnSetName As String) As IRelDictionary
        Function GetRels(ByVal pstrDefUID As String, ByVal pblnSort As Boolean) As IRelDictionary
        Function GetRels(ByVal pstrDefUID As String, ByVal ptypSource As SPF.Client.Schema.Collection.ExpandRelationSource, ByVal pblnSort As Boolean) As IRelDictionary

        Function GetRel(ByVal pstrDefUID As String, ByVal ptypSource As SPF.Client.Schema.Collection.ExpandRelationSource) As SPF.Client.Schema.Interface.IRel
        Function GetRel(ByVal pstrDefUID As String) As SPF.Client.Schema.Interface.IRel
        ''' <summary>
        ''' Argument order differs between overloads: with two strings the definition UID comes
        ''' first, and with three it sits in the middle, between the End1 and End2 UIDs.
        ''' </summary>
        Function GetRel(ByVal pstrDefUID As String, ByVal pstrEnd2UID As String) As SPF.Client.Schema.Interface.IRel
        Function GetRel(ByVal pstrEnd1UID As String, ByVal pstrDefUID As String, ByVal pstrEnd2UID As String) As SPF.Client.Schema.Interface.IRel
    End Interface
End Namespace
