Option Strict On
Imports System.Xml
Imports SPF.Client.Administration
Imports SPF.Client.Resources
Imports SPF.Client.Schema.[Interface]

Namespace Schema.Collection
	''' <summary>
	''' Represents a collection of <see cref="IViewDefDetail">IViewDefDetail</see> objects.
	''' </summary>
	''' <remarks>This collection will sort default for SortSequence on IViewDefDetail</remarks>
	Public Class IViewDefDetailCollection
		Inherits ObjectDictionary

		''' <summary>
		''' cache pointer to ParentObject
		''' </summary>
		Private mobjParentObj As IViewDef

#Region "Constructors"
		''' <summary>
		''' This constructor sets no parent, leaves Sorted unchanged and reads no XML.
		''' </summary>
		Public Sub New(ByRef pobjSPFSession As SPFSession)
			MyBase.New(pobjSPFSession)
		End Sub

		Public Sub New(ByRef pobjSPFSession As SPFSession, ByRef pobjParentObject As IViewDef, ByRef pnodXMLNodes As XmlNodeList)
			MyBase.New(pobjSPFSession)
			' mobjParentObj must be set before SetXMLNode runs, because every detail read from the
			' XML is linked to it through SetViewDef. Setting it afterwards would leave those
			' details linked to Nothing.
			mobjParentObj = pobjParentObject
			'<KEY>default for a viewdef detail is any item with a sort sequence
			Me.Sorted = True
			SetXMLNode(pnodXMLNodes)
		End Sub

#End Region

		''' <summary>
		''' construct an objectdictionary of all displayed objectviewdetail objects with a non-zero sort sequence and sort it
		''' </summary>
		Public Function GetViewDefDetailsToSort() As IObjectDictionary
			Dim objViewDefDet As IViewDefDetail
			Dim objTemp As New ObjectDictionary(SPFSession)
			Dim objEnumerator As IObjectEnumerator = GetEnumerator()
			While objEnumerator.MoveNext
				objViewDefDet = CType(objEnumerator.Value.Interfaces("IViewDefDetail"), IViewDefDetail)
				' Both conditions must hold. A zero SortSequence means the column is not sorted,
				' and hidden columns are left out even when they have a sequence. Negative
				' sequences are kept.
				If objViewDefDet.SortSequence <> 0 And objViewDefDet.DisplayIndicator = True Then
					objTemp.Add(objViewDefDet.IObject)
				End If
			End While
			objEnumerator = Nothing
			' Only the new dictionary is ordered by SortSequence; this collection keeps its own
			' order.
			objTemp.Sort("IViewDefDetail", "SortSequence")
			Return objTemp
		End Function

		''' <summary>
		''' read in from the XML
		''' </summary>
		''' <param name="pnodObjects"></param>
		Private Sub SetXMLNode(ByVal pnodObjects As XmlNodeList)
			Dim objLoaderEnum As System.Collections.IEnumerator = pnodObjects.GetEnumerator
			Dim objXmlElement As XmlElement
			Dim objIObject As IObject
			Dim objViewDefDetail As IViewDefDetail

			While objLoaderEnum.MoveNext()
				' Every node in the list must be an XmlElement or this cast throws. Elements with
				' any name other than VIEWDEFDET are skipped.
				objXmlElement = CType(objLoaderEnum.Current, XmlElement)
				If objXmlElement.Name = "VIEWDEFDET" Then
					' An attribute missing from the element leaves its string property as ""
					' rather than Nothing. dind and pr are True only for the exact value "1", so
					' "true" or "0" reads as False.
					objIObject = SPF.Client.Schema.Utilities.CreateObjectLocally(SPFSession, "ViewDefDet", "", "")
					objViewDefDetail = CType(objIObject.Interfaces("IViewDefDetail"), IViewDefDetail)
					objViewDefDetail.SetViewDef(mobjParentObj)



					'<KEY>Check for edge
					If Not objXmlElement.Attributes.GetNamedItem("edge") Is Nothing Then
						objViewDefDetail.EdgeDefName = objXmlElement.Attributes.GetNamedItem("edge").Value
					Else
						objViewDefDetail.EdgeDefName = ""
					End If

					'<KEY>Check for VPN
					If Not objXmlElement.Attributes.GetNamedItem("vpn") Is Nothing Then
						objViewDefDetail.DisplayAs = objXmlElement.Attributes.GetNamedItem("vpn").Value
					Else
						objViewDefDetail.DisplayAs = ""
					End If

					'<KEY>Check for Interface Object
					If Not objXmlElement.Attributes.GetNamedItem("ifobj") Is Nothing Then
						objViewDefDetail.InterfaceObject = objXmlElement.Attributes.GetNamedItem("ifobj").Value
					Else
						objViewDefDetail.InterfaceObject = ""
					End If

					'<KEY>Check for Property Name
					If Not objXmlElement.Attributes.GetNamedItem("pn") Is Nothing Then
						objViewDefDetail.PropertyName = objXmlElement.Attributes.GetNamedItem("pn").Value
					Else
						objViewDefDetail.PropertyName = ""
					End If

					'<KEY>Check for SortSequence
					If Not objXmlElement.Attributes.GetNamedItem("ss") Is Nothing AndAlso objXmlElement.Attributes.GetNamedItem("ss").Value <> "" AndAlso IsNumeric(objXmlElement.Attributes.GetNamedItem("ss").Value) Then
						' CInt rounds a fractional value, so ss="3.6" gives a SortSequence of 4.
						objViewDefDetail.SortSequence = CInt(objXmlElement.Attributes.GetNamedItem("ss").Value)
					Else
						' A missing, empty or non-numeric ss gives 0, which keeps the detail out
						' of GetViewDefDetailsToSort.
						objViewDefDetail.SortSequence = 0
					End If

					'<KEY>Check for SortType (Ascending or Descending)
					If Not objXmlElement.Attributes.GetNamedItem("acn") Is Nothing Then
						objViewDefDetail.SortType = objXmlElement.Attributes.GetNamedItem("acn").Value
					Else
						objViewDefDetail.SortType = ""
					End If

					'<KEY>Check for type 
					If Not objXmlElement.Attributes.GetNamedItem("type") Is Nothing Then
						objViewDefDetail.PropertyType = objXmlElement.Attributes.GetNamedItem("type").Value
					Else
						objViewDefDetail.PropertyType = ""
					End If

					'<KEY>Check for Picklist
					If Not objXmlElement.Attributes.GetNamedItem("picklist") Is Nothing Then
						objViewDefDetail.PicklistName = objXmlElement.Attributes.GetNamedItem("picklist").Value
					Else
						objViewDefDetail.PicklistName = ""
					End If

					'<KEY>Check for Display 
					objViewDefDetail.DisplayIndicator = (Not objXmlElement.Attributes.GetNamedItem("dind") Is Nothing AndAlso objXmlElement.Attributes.GetNamedItem("dind").Value = "1")

					'<KEY>Check for Prompt
					objViewDefDetail.Prompt = (Not objXmlElement.Attributes.GetNamedItem("pr") Is Nothing AndAlso objXmlElement.Attributes.GetNamedItem("pr").Value = "1")

					'---- Default Input Criteria
					objViewDefDetail.InputCriteria = ""

					'<KEY>Add object to the collection
					Add(objIObject)
				End If
			End While
			objLoaderEnum = Nothing
		End Sub

		''' <summary>
		''' Used to convert the defined operators to their integer values which are to be used while 
		''' readding them from XML
		''' </summary>
		''' <param name="pstrOperator">OperatorName</param>
		''' <returns>OperatorValue</returns>
		Public Function ConvertOperators(ByVal pstrOperator As String) As String
			Dim strFindValue As String
			Dim strNotEqualValue As String
			Dim strEqualValue As String
			Dim strGTEValue As String
			Dim strGTValue As String
			Dim strLTEValue As String
			Dim strLTValue As String

			strGTValue = SPFResources.GetString(16996).ToUpper
			strEqualValue = SPFResources.GetString(16979).ToUpper
			strNotEqualValue = SPFResources.GetString(16980).ToUpper
			strGTEValue = SPFResources.GetString(16981).ToUpper
			strLTEValue = SPFResources.GetString(16982).ToUpper
			strLTValue = SPFResources.GetString(16983).ToUpper
			strFindValue = SPFResources.GetString(16984).ToUpper

			' Operator names come from localized resources and are matched case-insensitively. If
			' two resources share text, the first matching case wins. An empty operator means " =
			' ", and anything unrecognised is returned unchanged. A Nothing operator throws on
			' ToUpper.
			Select Case pstrOperator.ToUpper
				Case strEqualValue
					Return " = "
				Case strNotEqualValue
					Return " != "
				Case strFindValue
					Return " like "
				Case strGTEValue
					Return " >= "
				Case strGTValue
					Return " > "
				Case strLTEValue
					Return " <= "
				Case strLTValue
					Return " < "
				Case ""
					Return " = "
				Case Else
					Return pstrOperator
			End Select
		End Function

		''' ----------------------------------------------------------------------
		''' <summary>
		''' Creates a BO within an AdHoc 'filter query' looking for a BO with all of
		''' the specified IC with these values.
		''' </summary>
		''' <param name="robjBOData"></param>
		''' <param name="pstrIntName"></param>
		''' <param name="pstrExtName"></param>
		''' <param name="pstrValue"></param>
		''' <param name="pstrUOM"></param>
		''' <param name="pstrIC"></param>
		''' <returns></returns>
		''' ----------------------------------------------------------------------
		Private Function CreateAdHocBODataElement(ByVal robjBOData As XmlElement, ByVal pstrIntName As String, ByVal pstrExtName As String, ByVal pstrValue As String, ByVal pstrUOM As String, ByVal pstrIC As String) As XmlElement
			' The passed element is changed in place and the same instance is returned. Existing
			' values of these ten attributes are overwritten, and un, ls, cd, td and o are always
			' blanked.
			With robjBOData
				.SetAttribute("en", pstrExtName)
				.SetAttribute("v", pstrValue)
				.SetAttribute("ic", pstrIC)
				.SetAttribute("in", pstrIntName)
				.SetAttribute("uom", pstrUOM)
				.SetAttribute("un", "")
				.SetAttribute("ls", "")
				.SetAttribute("cd", "")
				.SetAttribute("td", "")
				.SetAttribute("o", "")
			End With

			Return robjBOData
		End Function

		''' <summary>
		''' Check if the prompt is required for any of the property values defined in this collection
		''' </summary>
		''' <returns>False if no prompt is required ; True if the prompt is required</returns>
		Public Function IsPromptRequired() As Boolean
			Dim objViewDefDetail As IViewDefDetail
			Dim objEnumerator As IObjectEnumerator = GetEnumerator()
			' Stops at the first detail with Prompt set; an empty collection returns False.
			While objEnumerator.MoveNext
				objViewDefDetail = CType(objEnumerator.Value.Interfaces("IViewDefDetail"), IViewDefDetail)
				If objViewDefDetail.Prompt = True Then
					Return True
				End If
			End While
			objEnumerator = Nothing
			Return False
		End Function


	End Class
End Namespace
