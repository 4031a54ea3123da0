Imports System.Collections

Namespace SPF.SmartComponentModel


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Represents a collection of ISmartAttribute attributes.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Interface ISmartAttributeCollection
        Inherits ICollection


        ''' <summary>
        ''' The two default indexers let callers read an attribute by position or by name, and
        ''' neither can set one, so this interface gives no way to change the collection.
        ''' </summary>
        Default ReadOnly Property Item(ByVal index As Integer) As ISmartAttribute
        ''' <summary>
        ''' The argument type picks the overload, so both coll("Name") and coll(0) are valid VB.
        ''' </summary>
        Default ReadOnly Property Item(ByVal name As String) As ISmartAttribute

#Region " Methods... "

#Region " Enumerator related... "

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Retrieves an enumerator for the collection.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        Function GetEnumerator() As ISmartAttributeEnumerator

#End Region

#End Region

    End Interface

End Namespace
