Imports System.Collections

Namespace SPF.SmartComponentModel

#Region " ISmartControlItemCollection "

#Region " Comments "

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Provides a collection of ISmartControlItem.
    ''' </summary>
    ''' --------------------------------------------------------------------------------

#End Region

    Public Interface ISmartControlItemCollection
        Inherits IList
        Inherits ICollection


#Region " Functions... "


        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a list of components to the collection.
        ''' </summary>
        ''' <param name="items">
        ''' Collection of objects to add.
        ''' </param>
        ''' --------------------------------------------------------------------------------
        Sub AddRange(ByVal items As ISmartComponentCollection)


        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Retrieves the collection item matching the specified index.
        ''' </summary>
        ''' <param name="index">Index of item to retrieve</param>
        ''' <value>Collection item to retrieve</value>
        ''' --------------------------------------------------------------------------------
        Default ReadOnly Property Item(ByVal index As Integer) As ISmartControlItem


        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Adds an item to the collection.
        ''' </summary>
        ''' <param name="item">The item to add.</param>
        ''' --------------------------------------------------------------------------------
        Overloads Function Add(ByVal item As ISmartComponent) As ISmartControlItem


        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Convenience method for retrieving the collection as a ISmartComponentCollection.
        ''' </summary>
        ''' <returns>Converted collection</returns>
        ''' --------------------------------------------------------------------------------
        Function GetSmartComponents() As ISmartComponentCollection


#End Region

    End Interface

#End Region

End Namespace
