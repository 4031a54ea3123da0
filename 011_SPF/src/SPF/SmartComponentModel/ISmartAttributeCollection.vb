Imports System.Collections

Namespace SPF.SmartComponentModel


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Represents a collection of ISmartAttribute attributes.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Interface ISmartAttributeCollection
        Inherits ICollection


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
