' Holds a name, display name and mutable value as a minimal ISmartAttribute, with every other
' member giving a fixed answer. Name and DisplayName are private implementations, so they can be
' read only through an ISmartAttribute reference. The setters of IsReadOnly, DisplayValue,
' BackColor and IsHidden discard their input, so those report False, the value's text, White and
' False. Type returns the default of SmartAttributeTypes, and Parent and GetEnumeratedList return
' Nothing.
Imports SPF.SmartComponentModel

Namespace SPF.SmartComponents
''' <summary>
''' General implementation of the <see cref="ISmartAttribute"/> interface.
''' </summary>
<Serializable()> Public Class SmartAttributeBase
	Implements ISmartAttribute

	Private mstrName As String = ""
	Private mstrDisplayName As String = ""

	Private mobjValue As Object

	Public Sub New(ByVal pstrName As String, ByVal pstrDisplayName As String, ByVal pobjValue As Object)
		mstrName = pstrName
		mstrDisplayName = pstrDisplayName
		mobjValue = pobjValue
	End Sub

	''' <summary>
	''' Reached by casting to ISmartAttribute, as the name lookup in SmartAttributeCollectionBase
	''' does.
	''' </summary>
	Private ReadOnly Property Name As String Implements ISmartAttribute.Name
		Get
			Return mstrName
		End Get
	End Property

	Private ReadOnly Property DisplayName As String Implements ISmartAttribute.DisplayName
		Get
			Return mstrDisplayName
		End Get
	End Property

	Public Property Value As Object Implements ISmartAttribute.Value
		Get
			Return mobjValue
		End Get
		Set(value As Object)
			mobjValue = value
		End Set
	End Property

	Public Property IsReadOnly As Boolean Implements ISmartAttribute.IsReadOnly
		Get
			Return False
		End Get
		Set(value As Boolean)
		End Set
	End Property

	Public ReadOnly Property Type As SmartAttributeTypes Implements ISmartAttribute.Type
		Get
			Return Nothing
		End Get
	End Property

	Public Function GetEnumeratedList() As ISmartComponentCollection Implements ISmartAttribute.GetEnumeratedList
		Return Nothing
	End Function

	Public ReadOnly Property Parent As ISmartComponent Implements ISmartAttribute.Parent
		Get
			Return Nothing
		End Get
	End Property

	Public Property DisplayValue As String Implements ISmartAttribute.DisplayValue
		Get
			' Computed from Value on each read: Nothing stays Nothing, otherwise ToString is used,
			' so 42 gives "42".
			If Value IsNot Nothing Then
				Return Value.ToString
			Else
				Return Nothing
			End If
		End Get
		Set(value As String)
		End Set
	End Property

	Public Property BackColor As System.Drawing.Color Implements ISmartAttribute.BackColor
		Get
			Return System.Drawing.Color.White
		End Get
		Set(value As System.Drawing.Color)
		End Set
	End Property

	Public Property IsHidden As Boolean Implements ISmartAttribute.IsHidden
		Get
			Return False
		End Get
		Set(value As Boolean)
		End Set
	End Property

	Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo

		Throw New NotImplementedException("Property comparison not implemented")

	End Function
End Class
End Namespace
