Imports System.Collections
Imports SPF.SmartComponentModel

Namespace SPF.Client.Collections

''' <summary>
''' Smart collection class that implements ISmartComponentCollection
''' </summary>
''' <remarks>
''' Inherited from ArrayList class. Usually acts as collection for 
''' other object within the framework
''' </remarks>
Public Class SmartArrayList
    Inherits ArrayList
    Implements ISmartComponentCollection

#Region "Constructor"
    
    ''' <summary>
    ''' Default constructor
    ''' </summary>    
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Provides indexing feature for the collection object
    ''' </summary>
    ''' <value>
    ''' Item name in the collection for which the value should be returned 
    ''' </value>
    ''' <returns>
    ''' Returns the item in the collection if found, else Null
    ''' </returns>
    ''' <remarks>
    ''' Loops through the items for the name and returns when found.
    ''' </remarks>
    Default Public ReadOnly Property Item(ByVal name As String) As ISmartComponent Implements ISmartComponentCollection.Item
        Get
            ' This is a linear scan that returns the first element whose Name matches exactly,
            ' using an ordinal, case-sensitive comparison. Later duplicates cannot be reached by
            ' name. Every element must be a non-null ISmartComponent, or the cast or the Name
            ' access throws.
            Dim testEnumerator As IEnumerator

            testEnumerator = Me.GetEnumerator()
            While testEnumerator.MoveNext()
                If String.Equals(DirectCast(testEnumerator.Current, ISmartComponent).Name, name) Then
                    Return DirectCast(testEnumerator.Current, ISmartComponent)
                End If
            End While

            testEnumerator = Nothing

            ' The result is Nothing for an empty list or when no element matches. A name of
            ' Nothing matches an element whose Name is Nothing.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Provides indexing feature for the collection object
    ''' </summary>
    ''' <value>
    ''' Item index in the collection for which the value should be returned 
    ''' </value>
    ''' <returns> 
    ''' Returns the item at the given index
    ''' </returns>
    Private ReadOnly Property ISmartComponentCollection_Item(ByVal index As Integer) As ISmartComponent _
        Implements ISmartComponentCollection.Item
        Get
            ' An index outside 0 to Count - 1 throws ArgumentOutOfRangeException from ArrayList.
            Return DirectCast(MyBase.Item(index), ISmartComponent)
        End Get
    End Property


#End Region

End Class
End Namespace
