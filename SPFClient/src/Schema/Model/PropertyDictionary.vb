Namespace Schema.Model
    ''' <summary>
    ''' The properties of one interface, keyed by property definition UID and kept in the order
    ''' they were added. Enumerating yields the Property objects themselves.
    ''' </summary>
    Public Class PropertyDictionary
        Implements IEnumerable

        Private mobjParent As InterfaceBase
        Private mobjItems As New Specialized.OrderedDictionary

        Public Sub New(ByVal pobjParent As InterfaceBase)
            mobjParent = pobjParent
        End Sub

        ''' <summary>
        ''' Returns the property, adding it (scope unknown) when the interface does not hold it.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal pstrPropertyDefinitionUID As String) As [Property]
            Get
                Return Item(pstrPropertyDefinitionUID, True)
            End Get
        End Property

        ''' <summary>
        ''' With pblnCreate False a missing property gives Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal pstrPropertyDefinitionUID As String, ByVal pblnCreate As Boolean) As [Property]
            Get
                Dim objProperty As [Property] = CType(mobjItems(pstrPropertyDefinitionUID), [Property])
                If objProperty Is Nothing AndAlso pblnCreate Then objProperty = Add(pstrPropertyDefinitionUID)
                Return objProperty
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return mobjItems.Count
            End Get
        End Property

        Public Function Contains(ByVal pstrPropertyDefinitionUID As String) As Boolean
            Return mobjItems.Contains(pstrPropertyDefinitionUID)
        End Function

        Public Function Add(ByVal pstrPropertyDefinitionUID As String) As [Property]
            Return Add(pstrPropertyDefinitionUID, ScopedByTypes.Unknown)
        End Function

        ''' <summary>
        ''' Adds a property of the given scope. A property already held is returned as it is,
        ''' taking the scope when it had none.
        ''' </summary>
        Public Function Add(ByVal pstrPropertyDefinitionUID As String, ByVal ptypScopedBy As ScopedByTypes) As [Property]
            Dim objProperty As [Property] = CType(mobjItems(pstrPropertyDefinitionUID), [Property])
            If objProperty Is Nothing Then
                objProperty = New [Property](pstrPropertyDefinitionUID, ptypScopedBy)
                objProperty.SetInterface(mobjParent)
                mobjItems.Add(pstrPropertyDefinitionUID, objProperty)
            ElseIf objProperty.ScopedBy = ScopedByTypes.Unknown Then
                objProperty.ScopedBy = ptypScopedBy
            End If
            Return objProperty
        End Function

        ''' <summary>
        ''' Adds a property of the given scope, read-only and hidden as given.
        ''' </summary>
        Public Function Add(ByVal pstrPropertyDefinitionUID As String, ByVal ptypScopedBy As ScopedByTypes, ByVal pblnIsReadOnly As Boolean, ByVal pblnIsHidden As Boolean) As [Property]
            Dim objProperty As [Property] = Add(pstrPropertyDefinitionUID, ptypScopedBy)
            objProperty.IsReadOnly = pblnIsReadOnly
            objProperty.IsHidden = pblnIsHidden
            Return objProperty
        End Function

        ''' <summary>
        ''' Holds the given property under its UID, replacing any property of that UID. The
        ''' property keeps the interface it belongs to.
        ''' </summary>
        Public Sub Add(ByVal pobjProperty As [Property])
            mobjItems(pobjProperty.PropertyDefinitionUID) = pobjProperty
        End Sub

        Public Sub Remove(ByVal pstrPropertyDefinitionUID As String)
            mobjItems.Remove(pstrPropertyDefinitionUID)
        End Sub

        Public Sub Remove(ByVal pobjProperty As [Property])
            mobjItems.Remove(pobjProperty.PropertyDefinitionUID)
        End Sub

        Public Function GetEnumerator() As IDictionaryEnumerator
            Return New ValueEnumerator(mobjItems.GetEnumerator)
        End Function

        Private Function GetEnumeratorNonGeneric() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

    ''' <summary>
    ''' A dictionary enumerator whose Current is the entry's value, so For Each gives the items
    ''' while Key and Value stay available.
    ''' </summary>
    Friend Class ValueEnumerator
        Implements IDictionaryEnumerator

        Private mobjInner As IDictionaryEnumerator

        Public Sub New(ByVal pobjInner As IDictionaryEnumerator)
            mobjInner = pobjInner
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Return mobjInner.Value
            End Get
        End Property

        Public ReadOnly Property Entry() As DictionaryEntry Implements IDictionaryEnumerator.Entry
            Get
                Return mobjInner.Entry
            End Get
        End Property

        Public ReadOnly Property Key() As Object Implements IDictionaryEnumerator.Key
            Get
                Return mobjInner.Key
            End Get
        End Property

        Public ReadOnly Property Value() As Object Implements IDictionaryEnumerator.Value
            Get
                Return mobjInner.Value
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Return mobjInner.MoveNext()
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            mobjInner.Reset()
        End Sub

    End Class
End Namespace
