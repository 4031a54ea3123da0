Namespace SPF.Common.DifferenceClasses

	''' <summary>
	''' Records one property whose value differs between two compared objects. The values are kept
	''' in the Attributes collection, not in fields, and the Value and NewValue getters read them
	''' back by the keys set in the constructor.
	''' </summary>
	Public Class PropertyDifference
		Inherits DifferenceBase

#Region "Constructors"

		''' <summary>
		''' Constructor for DifferenceMissing
		''' </summary>
		Public Sub New(ByVal pobjState As DifferenceState, _
					   ByVal pstrPropertyDefinitionUID As String, _
					   ByVal pstrValue As String)

			' Passes Nothing as the new value, since a missing property has only one side.
			Me.New(pobjState, pstrPropertyDefinitionUID, pstrValue, Nothing)

		End Sub


		''' <summary>
		''' Constructor for DifferenceModified
		''' </summary>
		Public Sub New(ByVal pobjState As DifferenceState, _
					   ByVal pstrPropertyDefinitionUID As String, _
					   ByVal pstrValue As String, _
					   ByVal pstrNewValue As String)

			Me.State = pobjState
			Me.DefUID = pstrPropertyDefinitionUID

			' The keys "Value" and "NewValue" must match the lookups in the Value and NewValue
			' getters.
			Me.Attributes.SetAttribute("Value").Value = pstrValue
			Me.Attributes.SetAttribute("NewValue").Value = pstrNewValue
			Me.Attributes.SetAttribute("Icon").Value = "PropertyDef"

		End Sub

#End Region

#Region "Properties"

		''' <summary>
		''' The UID of the relevant PropertyDefinition
		''' </summary>
		Public ReadOnly Property PropertyDefinitionUID() As String
			Get

				Return Me.DefUID

			End Get
		End Property

		''' <summary>
		''' The string value of the Property (comparison object)
		''' </summary>
		Public ReadOnly Property Value() As String
			Get

				Dim strValue As String = String.Empty

				' Returns String.Empty, not Nothing, when the attribute is absent.
				If Me.Attributes.Contains("Value") = True Then strValue = Me.Attributes("Value").Value

				Return strValue

			End Get
		End Property

		''' <summary>
		''' The string value of the Property (reference object)
		''' </summary>
		Public ReadOnly Property NewValue() As String
			Get

				Dim strValue As String = String.Empty

				If Me.Attributes.Contains("NewValue") = True Then strValue = Me.Attributes("NewValue").Value

				Return strValue

			End Get
		End Property

		''' <summary>
		''' A Difference object cannot have children
		''' </summary>
		Public Overrides ReadOnly Property Children() As SmartComponentModel.ISmartComponentCollection
			Get

				' This is always Nothing, so callers should test SupportsChildren first.
				Return Nothing

			End Get
		End Property

		''' <summary>
		''' A Difference object cannot have children
		''' </summary>
		Public Overrides ReadOnly Property SupportsChildren() As Boolean
			Get

				Return False

			End Get
		End Property

#End Region

	End Class

	''' <summary>
	''' Add accepts duplicates and lookup by UID is a linear scan. Two entries can share a
	''' PropertyDefinitionUID, and the string Item then returns the first.
	''' </summary>
	Public Class PropertyDifferenceCollection

		Inherits List(Of PropertyDifference)
		Implements SmartComponentModel.ISmartComponentCollection

#Region "Fields"

		Private mobjParentInterface As InterfaceDifference

#End Region

#Region "Constructors"

		''' <summary>
		''' Empty constructor
		''' </summary>
		Public Sub New()

		End Sub

		''' <summary>
		''' Constructor for PropertyDifferenceCollection
		''' </summary>
		Public Sub New(ByVal pobjParentInterfaceDifference As InterfaceDifference)

			' ParentInterface stays Nothing when the empty constructor is used.
			Me.mobjParentInterface = pobjParentInterfaceDifference

		End Sub

#End Region

#Region "Properties"

		''' <summary>
		''' The parent interface of this collection
		''' </summary>
		Public ReadOnly Property ParentInterface() As InterfaceDifference

			Get
				Return Me.mobjParentInterface
			End Get

		End Property

		''' <summary>
		''' Return the PropertyDifference at the specified index in the interface
		''' </summary>
		Public Shadows ReadOnly Property Item(ByVal index As Integer) As SmartComponentModel.ISmartComponent _
			Implements SmartComponentModel.ISmartComponentCollection.Item

			Get
				' Shadows List.Item so the collection can implement the interface. An out-of-range
				' index throws ArgumentOutOfRangeException.
				Return MyBase.Item(index)
			End Get

		End Property

		''' <summary>
		''' Return the PropertyDifference with the specified PropertyDefinitionUID, returns nothing if the property is not under the interface
		''' </summary>
		''' <param name="pstrPropertyDefinitionUID">PropertyDefinitionUID of the property</param>
		Public Shadows ReadOnly Property Item(ByVal pstrPropertyDefinitionUID As String) As SmartComponentModel.ISmartComponent _
			Implements SmartComponentModel.ISmartComponentCollection.Item

			Get

				For Each lobjProperty As PropertyDifference In Me

					If lobjProperty.PropertyDefinitionUID = pstrPropertyDefinitionUID Then Return lobjProperty

				Next

				' Returns Nothing, not an exception, when no entry matches.
				Return Nothing

			End Get

		End Property


#End Region

#Region "Methods"

		''' <summary>
		''' Add the PropertyDifference to the end of the collection
		''' </summary>
		''' <param name="value">PropertyDifference</param>
		Public Overloads Sub Add(ByVal value As PropertyDifference)

			MyBase.Add(value)

		End Sub

		''' <summary>
		''' Add the Property to the end of collection
		''' </summary>
		''' <param name="pobjState">The difference state of this property</param>
		''' <param name="pstrPropertyDefinitionUID">The UID of the PropertyDefinition for this property</param>
		''' <returns>The newly created PropertyDifference</returns>
		Public Overloads Function Add(ByVal pobjState As DifferenceState, _
									  ByVal pstrPropertyDefinitionUID As String, _
									  ByVal pstrValue As String) As PropertyDifference

			Return Me.Add(pobjState, pstrPropertyDefinitionUID, pstrValue, Nothing)

		End Function

		''' <summary>
		''' Add the Property to the end of collection
		''' </summary>
		''' <param name="pobjState">The difference state of this property</param>
		''' <param name="pstrPropertyDefinitionUID">The UID of the PropertyDefinition for this property</param>
		''' <returns>The newly created PropertyDifference</returns>
		Public Overloads Function Add(ByVal pobjState As DifferenceState, _
									  ByVal pstrPropertyDefinitionUID As String, _
									  ByVal pstrValue As String, _
									  ByVal pstrNewValue As String) As PropertyDifference

			Dim lobjPropertyDifference As New PropertyDifference(pobjState, pstrPropertyDefinitionUID, pstrValue, pstrNewValue)

			Me.Add(lobjPropertyDifference)

			Return lobjPropertyDifference

		End Function

#End Region

	End Class

End Namespace
