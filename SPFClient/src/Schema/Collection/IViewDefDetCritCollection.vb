Imports SPF.Client.Administration
Imports SPF.Client.Schema.[Interface]

Namespace Schema.Collection
	''' <summary>
	''' Represents a collection of <see cref="IViewDefDetCrit">IViewDefDetCrit</see> objects.
	''' </summary>
	Public Class IViewDefDetCritCollection
		Inherits ObjectDictionary

		Public Sub New(ByVal pobjSPFSession As SPFSession)
			MyBase.New(pobjSPFSession)
		End Sub

		Default Public Shadows Property Item(ByVal uid As String) As IViewDefDetCrit
			Get
				Return CType(MyBase.Item(uid).Interfaces("IViewDefDetCrit"), IViewDefDetCrit)
			End Get
			Set(ByVal Value As IViewDefDetCrit)
				MyBase.Item(uid) = Value.IObject
			End Set
		End Property

		Default Public Shadows Property Item(ByVal index As Integer) As IViewDefDetCrit
			Get
				Return CType(MyBase.Item(index).Interfaces("IViewDefDetCrit"), IViewDefDetCrit)
			End Get
			Set(ByVal Value As IViewDefDetCrit)
				MyBase.Item(index) = Value.IObject
			End Set
		End Property

		Public Shadows Property ItemByOBID(ByVal obid As String) As IViewDefDetCrit
			Get
				Return CType(MyBase.ItemByObid(obid).Interfaces("IViewDefDetCrit"), IViewDefDetCrit)
			End Get
			Set(ByVal Value As IViewDefDetCrit)
				MyBase.ItemByOBID(obid) = Value.IObject
			End Set
		End Property

		Public Overloads Sub Add(ByVal value As IViewDefDetCrit)
			MyBase.Add(value.IObject)
		End Sub

		''' <summary>
		''' Add a BO to the collection
		''' </summary>
		''' <param name="pstrOperator">Operator to be used in the criteria</param>
		''' <param name="pstrInputCriteria">Value to be condifured for the criteria</param>
		''' <param name="pstrAndOr">Joining Operator (AND/OR/)</param>
		Public Overloads Sub Add(ByVal pstrOperator As String, ByVal pstrInputCriteria As String, ByVal pstrAndOr As String)
			' Create new BO for entry
			Dim objIObject As IObject
			' The values are stored exactly as given; the operator and the joining word are not
			' checked.
			objIObject = Utilities.CreateObjectLocally(SPFSession, "ViewDefCrit", "", "")

			' Fill values for BO
			Dim objViewDefDetCrit As IViewDefDetCrit
			objViewDefDetCrit = CType(objIObject.Interfaces("IViewDefDetCrit"), IViewDefDetCrit)
			objViewDefDetCrit.Operator = pstrOperator
			objViewDefDetCrit.InputCriteria = pstrInputCriteria
			objViewDefDetCrit.AndOr = pstrAndOr

			' Add to collection
			Add(objViewDefDetCrit)
		End Sub

		''' <summary>
		''' Creates the Define By string
		''' </summary>
		''' <returns>define by</returns>
		Public Function GetDisplayAs() As String
			' An empty collection returns "".
			Dim strValue As String = ""
			Dim objViewDefCrit As IViewDefDetCrit
			Dim objEnumerator As IObjectEnumerator = GetEnumerator()
			While objEnumerator.MoveNext
				objViewDefCrit = CType(objEnumerator.Value.Interfaces("IViewDefDetCrit"), IViewDefDetCrit)
				' Only the first entry loses its joining word. A leading "OR " or "AND " is cut
				' from its text. For example, "OR Name = A" then "AND Size > 2" gives "Name = A, AND Size > 2".
				If strValue = "" Then
					' If this DisplayAs is "", strValue stays empty, so the next entry is also
					' treated as the first.
					strValue = objViewDefCrit.DisplayAs
					If strValue.ToUpper.StartsWith("OR ") Then
						strValue = strValue.Substring(3, strValue.Length - 3)
					End If
					If strValue.ToUpper.StartsWith("AND ") Then
						strValue = strValue.Substring(4, strValue.Length - 4)
					End If
				Else
					strValue += ", " & objViewDefCrit.DisplayAs
				End If
			End While
			objEnumerator = Nothing
			Return strValue
		End Function

	End Class
End Namespace
