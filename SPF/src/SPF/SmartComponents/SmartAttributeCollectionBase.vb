' Stores smart attributes in a CollectionBase list tied to a parent component, with lookup by name
' or by position. Enumeration goes through an attribute-typed wrapper that forwards to the list's
' own enumerator, so the name lookup and For Each both follow list order.
Imports SPF.SmartComponentModel

Namespace SPF.SmartComponents

<Serializable()> Public Class SmartAttributeCollectionBase
	Inherits CollectionBase
	Implements ISmartAttributeCollection

	Private mobjParent As ISmartComponent

	Protected Friend Sub New(ByVal pobjParent As ISmartComponent)
		mobjParent = pobjParent
	End Sub

	Public ReadOnly Property Parent As ISmartComponent
		Get
			Return mobjParent
		End Get
	End Property

	Public ReadOnly Property Item(ByVal pstrName As String) As ISmartAttribute Implements ISmartAttributeCollection.Item
		Get
			' Linear scan that returns the first attribute whose Name equals pstrName. A duplicate
			' name hides later entries, and an unknown name gives Nothing rather than an
			' exception.
			Dim lobjEnumerator As ISmartAttributeEnumerator = Me.GetEnumerator

			While lobjEnumerator.MoveNext
				If DirectCast(lobjEnumerator.Current, ISmartAttribute).Name = pstrName Then Return DirectCast(lobjEnumerator.Current, ISmartAttribute)
			End While

			'Gracefully handle attribute not found
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property Item(ByVal index As Integer) As ISmartAttribute Implements ISmartAttributeCollection.Item
		Get
			' An index outside the list throws ArgumentOutOfRangeException from the underlying
			' list.
			Return List(index)
		End Get
	End Property

	''' <summary>
	''' Shadows the base enumerator so callers using the interface get an ISmartAttributeEnumerator.
	''' </summary>
	Public Shadows Function GetEnumerator() As ISmartAttributeEnumerator Implements ISmartAttributeCollection.GetEnumerator
		Return New SmartAttributeEnumerator(MyBase.GetEnumerator)
	End Function

	Public Class SmartAttributeEnumerator
		Implements ISmartAttributeEnumerator

		Private mobjEnumerator As IEnumerator

		Public Sub New(ByVal pobjEnumerator As IEnumerator)
			mobjEnumerator = pobjEnumerator
		End Sub

		Public ReadOnly Property Attribute As ISmartAttribute Implements ISmartAttributeEnumerator.Attribute
			Get
				' Throws InvalidCastException if the list holds something that is not an
				' ISmartAttribute.
				Return DirectCast(Current, ISmartAttribute)
			End Get
		End Property

		Public ReadOnly Property Current As Object Implements System.Collections.IEnumerator.Current
			Get
				Return mobjEnumerator.Current
			End Get
		End Property

		Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
			Return mobjEnumerator.MoveNext
		End Function

		Public Sub Reset() Implements System.Collections.IEnumerator.Reset
			mobjEnumerator.Reset()
		End Sub

	End Class

End Class
End Namespace
