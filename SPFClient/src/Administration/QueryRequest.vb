Imports SPF.Client.Forms
Imports SPF.Client.Schema

Namespace Administration

	''' <summary>
	''' Query Container: Contains node with queries (properties, interface props, rel props etc...)
	''' </summary>
	''' <remarks></remarks>
	Public Class QueryRequest

#Region " Properties "

#Region " Private members "

		Public Enum ConfigBehaviour
			NullConfigQuery
			SelectedQueryConfigsOnly
			SelectedConfigsAndHigherConfigs
		End Enum
		Private mobjSession As SPFSession
		Private mobjServerRequest As ServerRequest
		Private mblnCountOnly As Boolean
		Private mstrColumnSetName As String
		Private mstrMethodUID As String
		Private mobjQueryConfigBehaviour As ConfigBehaviour = ConfigBehaviour.SelectedConfigsAndHigherConfigs
		Private mnodQueryContainer As Xml.XmlNode

#End Region

		Public ReadOnly Property QueryConfigBehaviour() As ConfigBehaviour
			Get
				Return mobjQueryConfigBehaviour
			End Get
		End Property

		Public ReadOnly Property Session() As SPFSession
			Get
				Return mobjSession
			End Get
		End Property

		Public Property CountOnly() As Boolean
			Get
				Return mblnCountOnly
			End Get
			Set(ByVal Value As Boolean)
				mblnCountOnly = Value
			End Set
		End Property

		Public Property MethodUID() As String
			Get
				Return mstrMethodUID
			End Get
			Set(ByVal Value As String)
				mstrMethodUID = Value
			End Set
		End Property

		Public Property ColumnSetName() As String
			Get
				Return mstrColumnSetName
			End Get
			Set(ByVal Value As String)
				mstrColumnSetName = Value
				CType(mnodQueryContainer, Xml.XmlElement).SetAttribute("ColumnSetName", mstrColumnSetName)
			End Set
		End Property

		Friend ReadOnly Property QueryContainerNode() As Xml.XmlNode
			Get
				Return mnodQueryContainer
			End Get
		End Property

		Public ReadOnly Property QueryNodes() As Xml.XmlNodeList
			Get
				Return mnodQueryContainer.ChildNodes
			End Get
		End Property

#End Region

#Region " Public Methods "

		''' <summary>
		''' Instantiates new QueryRequest which defines a reusable Query at the application level
		''' Once instantiate you can then simply add elements to this request to be sent to the server when it is executed
		''' </summary>
		''' <param name="pobjSession">SPF Session</param>
		''' <param name="pblnCountOnly">Whether to perform count only query or actual query</param>
		''' <remarks></remarks>
		Public Sub New(ByVal pobjSession As SPFSession, ByVal pblnCountOnly As Boolean)
			Me.New(pobjSession, pblnCountOnly, "")
		End Sub

		''' <summary>
		''' Instantiates new QueryRequest which defines a reusable Query at the application level
		''' Once instantiate you can then simply add elements to this request to be sent to the server when it is executed
		''' </summary>
		''' <param name="pobjSession">SPF Session</param>
		''' <param name="pblnCountOnly">Whether to perform count only query or actual query</param>
		''' <param name="pstrColumnSet">Name of column set (optional)</param>
		''' <remarks></remarks>
		Public Sub New(ByVal pobjSession As SPFSession, ByVal pblnCountOnly As Boolean, ByVal pstrColumnSet As String)
			Me.New(pobjSession, pblnCountOnly, pstrColumnSet, "", False)
		End Sub

		''' <summary>
		''' Instantiates new QueryRequest which defines a reusable Query at the application level
		''' Once instantiate you can then simply add elements to this request to be sent to the server when it is executed
		''' </summary>
		''' <param name="pobjSession">SPF Session</param>
		''' <param name="pblnCountOnly">Whether to perform count only query or actual query</param>
		''' <param name="pstrColumnSet">Name of column set (optional)</param>
		''' <param name="pstrMethodUID">Name of model strcuture method for filtering query such as MethodUID</param>
		''' <param name="pblnRestrictedQuery">Whether section and type is restricted item (optimisation flag) based on user rights such as MultiConfigQuery in PPM</param>
		''' <remarks></remarks>
		Public Sub New(ByVal pobjSession As SPFSession, ByVal pblnCountOnly As Boolean, ByVal pstrColumnSet As String, _
			ByVal pstrMethodUID As String, ByVal pblnRestrictedQuery As Boolean)
			Me.New(pobjSession, pblnCountOnly, pstrColumnSet, pstrMethodUID, pblnRestrictedQuery, Nothing, ConfigBehaviour.SelectedConfigsAndHigherConfigs)
		End Sub

		''' <summary>
		''' Instantiates new QueryRequest which defines a reusable Query at the application level
		''' Once instantiate you can then simply add elements to this request to be sent to the server when it is executed
		''' </summary>
		''' <param name="pobjSession">SPF Session</param>
		''' <param name="pblnCountOnly">Whether to perform count only query or actual query</param>
		''' <param name="pstrColumnSet">Name of column set (optional)</param>
		''' <param name="pstrMethodUID">Name of model strcuture method for filtering query such as PROJ_GLOBAL, ANY_STRUCT</param>
		''' <param name="pblnRestrictedQuery">Whether section and type is restricted item (optimisation flag) based on user rights such as MultiConfigQuery in PPM</param>
		''' <param name="pobjGUIItem">GUI Item to base query on</param>
		''' <param name="pobjConfigBehaviour">Default sets a filter on all descendant configurations of the selected Configuration.
		'''  Setting to SelectedOnly only returns the requested Configuration objects</param>
		''' <remarks></remarks>
		Public Sub New(ByVal pobjSession As SPFSession, ByVal pblnCountOnly As Boolean, ByVal pstrColumnSet As String, _
			ByVal pstrMethodUID As String, ByVal pblnRestrictedQuery As Boolean, ByVal pobjGUIItem As Schema.Interface.ISPFGUIAccessControl, ByVal pobjConfigBehaviour As ConfigBehaviour)
			mobjSession = pobjSession
			mblnCountOnly = pblnCountOnly
			mstrMethodUID = pstrMethodUID
			mstrColumnSetName = pstrColumnSet
			mobjQueryConfigBehaviour = pobjConfigBehaviour

			' Multi-configuration data is requested for NullConfigQuery and
			' SelectedQueryConfigsOnly. The default SelectedConfigsAndHigherConfigs leaves it off.
			Dim blnIncludeMultiConfig As Boolean = QueryConfigBehaviour <> ConfigBehaviour.SelectedConfigsAndHigherConfigs
			' The overload taking CalledFrom is used only when there is a session and its
			' CalledFrom is non-empty. Otherwise the shorter overload is used, even with no
			' session.
			Dim lngReqType As Integer = If(mobjSession IsNot Nothing AndAlso Not String.IsNullOrEmpty(mobjSession.CalledFrom), 1, 0)

			If lngReqType <> 0 Then
				mobjServerRequest = New ServerRequest(mobjSession, "", mobjSession.CalledFrom, SPFComponentType.None, blnIncludeMultiConfig)
			Else
				mobjServerRequest = New ServerRequest(mobjSession, "", blnIncludeMultiConfig)
			End If
			' Every filter added later is a child of this QueryContainer under /Query, so
			' QueryNodes lists the filters in the order they were added.
			mnodQueryContainer = mobjServerRequest.Request.SelectSingleNode("/Query").AppendChild(mobjServerRequest.Request.CreateElement("QueryContainer"))
			' Both attributes are always written, even when empty. ColumnSetName is rewritten by
			' its setter so the node stays in step with the field.
			CType(mnodQueryContainer, Xml.XmlElement).SetAttribute("ColumnSetName", mstrColumnSetName)
			CType(mnodQueryContainer, Xml.XmlElement).SetAttribute("MethodUID", mstrMethodUID)

			'SRM-1037 Page query should apply named rest method
			'when it's not named rest method based access control, the full mode type access is only filtered by item acess
			If Not pblnRestrictedQuery Then
				mobjServerRequest.AddQueryElement("UnRestrictedQuery", Boolean.TrueString)
			End If

			' The GUI item is added only when it exists and has a class.
			If pobjGUIItem Is Nothing = False Then
				If pobjGUIItem.GetClass Is Nothing = False Then
					mobjServerRequest.AddQueryElement(pobjGUIItem.IObject.GetObjectNode("GUIItem"))
				End If
			End If
		End Sub

		''' <summary>
		''' Add a maximum number of objects to retrieve to the query request
		''' </summary>
		''' <param name="pintMaxToRetrieve">Maximum number of objects to retrieve</param>
		''' <remarks></remarks>
		Public Sub AddMaxToRetrieve(ByVal pintMaxToRetrieve As Integer)
			mobjServerRequest.AddQueryElement("MAXTORETRIEVE", pintMaxToRetrieve.ToString)
		End Sub

		''' <summary>
		''' Add a property element to query request
		''' </summary>
		''' <param name="pstrPropertyDefUID">Property to filter on</param>
		''' <param name="pstrValue">Value to filter</param>
		''' <remarks></remarks>
		Public Sub AddQueryProperty(ByVal pstrPropertyDefUID As String, ByVal pstrValue As String)
			Me.AddQueryProperty(pstrPropertyDefUID, pstrValue, "")
		End Sub

		''' <summary>
		''' Add a property element to query request
		''' </summary>
		''' <param name="pstrPropertyDefUID">Property to filter on</param>
		''' <param name="pstrValue">Value to filter</param>
		''' <param name="pstrUOM">Unit of measure of value filtered</param>
		''' <remarks></remarks>
		Public Sub AddQueryProperty(ByVal pstrPropertyDefUID As String, ByVal pstrValue As String, ByVal pstrUOM As String)
			Me.AddQueryProperty(pstrPropertyDefUID, pstrValue, pstrUOM, 0)
		End Sub

		''' <summary>
		''' Add a property element to query request
		''' </summary>
		''' <param name="pstrPropertyDefUID">Property to filter on</param>
		''' <param name="pstrValue">Value to filter</param>
		''' <param name="pstrUOM">Unit of measure of value filtered</param>
		''' <remarks></remarks>
		Public Sub AddQueryProperty(ByVal pstrPropertyDefUID As String, ByVal pstrValue As String, ByVal pstrUOM As String, ByVal pintComplexLevel As Integer)
			Dim nodQueryProperty As Xml.XmlNode

			' Multi-line values become |-separated, e.g. "A" & Environment.NewLine & "B" is sent
			' as "A|B". Only the full Environment.NewLine sequence is replaced.
			If pstrValue.Contains(Environment.NewLine) Then
				' Query custom properties using | to delimit (supported by server API)
				pstrValue = pstrValue.Replace(Environment.NewLine, "|")
			End If

			nodQueryProperty = mnodQueryContainer.AppendChild(mobjServerRequest.Request.CreateElement("QueryProperty"))
			CType(nodQueryProperty, Xml.XmlElement).SetAttribute("PropertyDefUID", pstrPropertyDefUID)
			CType(nodQueryProperty, Xml.XmlElement).SetAttribute("Value", pstrValue)
			CType(nodQueryProperty, Xml.XmlElement).SetAttribute("UOM", pstrUOM)
			' ComplexLevel is written only when positive. The shorter overloads pass 0, so it is
			' left out.
			If pintComplexLevel > 0 Then
				CType(nodQueryProperty, Xml.XmlElement).SetAttribute("ComplexLevel", pintComplexLevel.ToString)
			End If
		End Sub

		''' <summary>
		''' Add a interface element to query request
		''' </summary>
		''' <param name="pstrInterfaceUID">Interfaces to filter on</param>
		''' <remarks></remarks>
		Public Sub AddQueryInterface(ByVal pstrInterfaceUID As String)
			Dim nodQueryProperty As Xml.XmlNode

			nodQueryProperty = mnodQueryContainer.AppendChild(mobjServerRequest.Request.CreateElement("QueryInterface"))
			CType(nodQueryProperty, Xml.XmlElement).SetAttribute("InterfaceUID", pstrInterfaceUID)
		End Sub

		''' <summary>
		''' Add a relationship element for the query request
		''' </summary>
		''' <param name="pstrRelDefUID">Relationship to filter on</param>
		''' <param name="pstrDirection">Direction of ralationship</param>
		''' <param name="pstrPropertyDefUID">Property of related object in Relationship</param>
		''' <param name="pstrValue">Property value to fileter in relationship object</param>
		''' <remarks></remarks>
		Public Sub AddQueryRelDef(ByVal pstrRelDefUID As String, ByVal pstrDirection As String, ByVal pstrPropertyDefUID As String, ByVal pstrValue As String)
			Me.AddQueryRelDef(pstrRelDefUID, pstrDirection, pstrPropertyDefUID, pstrValue, 0)
		End Sub

		''' <summary>
		''' Add a relationship element for the query request
		''' </summary>
		''' <param name="pstrRelDefUID">Relationship to filter on</param>
		''' <param name="pstrDirection">Direction of ralationship</param>
		''' <param name="pstrPropertyDefUID">Property of related object in Relationship</param>
		''' <param name="pstrValue">Property value to fileter in relationship object</param>
		''' <remarks></remarks>
		Public Sub AddQueryRelDef(ByVal pstrRelDefUID As String, ByVal pstrDirection As String, ByVal pstrPropertyDefUID As String, ByVal pstrValue As String, ByVal pintComplexLevel As Integer)
			Dim nodQueryRel As Xml.XmlNode

			nodQueryRel = mnodQueryContainer.AppendChild(mobjServerRequest.Request.CreateElement("QueryRel"))
			CType(nodQueryRel, Xml.XmlElement).SetAttribute("RelDefUID", pstrRelDefUID)
			CType(nodQueryRel, Xml.XmlElement).SetAttribute("Direction", pstrDirection)
			CType(nodQueryRel, Xml.XmlElement).SetAttribute("PropertyDefUID", pstrPropertyDefUID)
			CType(nodQueryRel, Xml.XmlElement).SetAttribute("Value", pstrValue)
			' As with properties, ComplexLevel is written only when positive.
			If pintComplexLevel > 0 Then
				CType(nodQueryRel, Xml.XmlElement).SetAttribute("ComplexLevel", pintComplexLevel.ToString)
			End If
		End Sub

		''' <summary>
		''' Add a property comparison element for the query request
		''' </summary>
		''' <param name="pstrInterfaceDef">Interface Definition (ForDoc.PageCount)</param>
		''' <param name="pstrPropertyDef">Property (ForDoc.PageCount)</param>
		''' <param name="pstrOperator">Comparison Operator: ==,!=,!>,>, <, <=, >=</param>
		''' <param name="pstrValue">Value to compare to property</param>
		''' <remarks>Deprecated: Use AddQueryPropertyWithCriteria(ByVal pstrPropertyComparison As String)</remarks>
		Public Sub AddQueryPropertyWithCriteria(ByVal pstrInterfaceDef As String, ByVal pstrPropertyDef As String, ByVal pstrOperator As String, ByVal pstrValue As String)
			Dim nodQueryPropWithCriteria As Xml.XmlNode
			Dim strPropertyComparison As String

			nodQueryPropWithCriteria = mnodQueryContainer.AppendChild(mobjServerRequest.Request.CreateElement("QueryPropertyWithCriteria"))
			' Parts are joined with "~" as given, e.g. "ForDoc", "PageCount", ">", "10" gives
			' "ForDoc~PageCount~>~10". A part that itself holds "~" adds a field.
			strPropertyComparison = pstrInterfaceDef & "~" & _
									pstrPropertyDef & "~" & _
									pstrOperator & "~" & _
									pstrValue
			CType(nodQueryPropWithCriteria, Xml.XmlElement).SetAttribute("PropComparison", strPropertyComparison)
		End Sub

		''' <summary>
		''' Add a property comparison element for the query request
		''' </summary>
		''' <param name="pstrPathDefn">Node path definition i.e. Path##STRUCTURE#USES<-ITEMtoSTRUCT#IObject</param>
		''' <param name="pstrInterfaceDef">Interface Definition (ForDoc.PageCount)</param>
		''' <param name="pstrPropertyDef">Property (ForDoc.PageCount)</param>
		''' <param name="pstrOperator">Comparison Operator: ==,!=,!>,>, <, <=, >=</param>
		''' <param name="pstrValue">Value to compare to property</param>
		''' <remarks>Deprecated: Use AddQueryPropertyWithCriteria(ByVal pstrPropertyComparison As String)</remarks>
		Public Sub AddQueryPropertyWithCriteria(ByVal pstrPathDefn As String, ByVal pstrInterfaceDef As String, ByVal pstrPropertyDef As String, ByVal pstrOperator As String, ByVal pstrValue As String)
			Dim nodQueryPropWithCriteria As Xml.XmlNode
			Dim strPropertyComparison As String

			nodQueryPropWithCriteria = mnodQueryContainer.AppendChild(mobjServerRequest.Request.CreateElement("QueryPropertyWithCriteria"))
			' Same layout with the path first, giving five "~"-separated fields.
			strPropertyComparison = pstrPathDefn & "~" & _
									pstrInterfaceDef & "~" & _
									pstrPropertyDef & "~" & _
									pstrOperator & "~" & _
									pstrValue
			CType(nodQueryPropWithCriteria, Xml.XmlElement).SetAttribute("PropComparison", strPropertyComparison)
		End Sub

		''' <summary>
		''' Add a property comparison element for the query request
		''' </summary>
		''' <param name="pstrPropertyComparison">This property comparison should follow the format of Path##STRUCTURE#USES<-ITEMtoSTRUCT#IObject.STRUCT_TYPE_NAME#==#SPFStructLibrary~Plant</param>
		''' <remarks></remarks>
		Public Sub AddQueryPropertyWithCriteria(ByVal pstrPropertyComparison As String)
			Dim nodQueryPropWithCriteria As Xml.XmlNode

			nodQueryPropWithCriteria = mnodQueryContainer.AppendChild(mobjServerRequest.Request.CreateElement("QueryPropertyWithCriteria"))
			' The string is sent unchanged; the caller builds the whole comparison.
			CType(nodQueryPropWithCriteria, Xml.XmlElement).SetAttribute("PropComparison", pstrPropertyComparison)
		End Sub

		''' <summary>
		''' Execute the definition of the Query
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function ExecuteQuery() As QueryResult
			Dim strAPIName As String

			strAPIName = "Query"
			' CountOnly picks the API: "Query" or "QueryCount".
			If mblnCountOnly Then
				strAPIName += "Count"
			End If

			mobjServerRequest.ServerAPI = strAPIName

			SetUpServerReqAndRunQuery()

			Return New QueryResult(mobjServerRequest)
		End Function

		''' <summary>
		''' Shared tail of ExecuteQuery, ExecuteMultiConfigQuery and
		''' ExecuteMultiConfigQueryIncludingTerminated. Callers must assign ServerAPI first, because
		''' this method ends by executing the request.
		''' </summary>
		Private Sub SetUpServerReqAndRunQuery()
			'flow control of config behaviour
			'override query attribute in code behind, in case calling query is not changed
			If mobjQueryConfigBehaviour <> ConfigBehaviour.NullConfigQuery And mobjServerRequest.Request.SelectSingleNode("Query/Method").InnerText.StartsWith("MultiConfig") Then
				mnodQueryContainer.AppendChild(mobjServerRequest.Request.ImportNode(Me.Session.ConfigurationMultiQuery.GetObjectsNode(), True))
				'remove query filter from server request 
				RemoveQueryConfiguration()
			End If

			Dim nullConfig As Boolean = False
			If mobjQueryConfigBehaviour = ConfigBehaviour.NullConfigQuery Then
				nullConfig = True
			End If

			' NullConfigQuery is added only if absent, so running this again does not send a
			' second element. It is True only for the NullConfigQuery behaviour.
			If mobjServerRequest.Request.SelectSingleNode("/Query/NullConfigQuery") Is Nothing Then
				mobjServerRequest.AddQueryElement("NullConfigQuery", nullConfig.ToString)
			End If

			mobjServerRequest.Execute()
		End Sub

		Public Function ExecuteMultiConfigQueryIncludingTerminated() As TerminatedItemsQueryResult
			Dim strAPIName As String

			' This API name is fixed, so CountOnly is ignored here.
			strAPIName = "MultiConfigQueryCountLookdown"

			mobjServerRequest.ServerAPI = strAPIName

			SetUpServerReqAndRunQuery()

			' Results are built into a fresh container owned by the result, not into the session.
			Return New TerminatedItemsQueryResult(mobjServerRequest, New Schema.Collection.ContainerObjectDictionary(Me.Session))
		End Function

		''' <summary>
		''' Execute the definition of the Query as a MultiConfigQuery
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function ExecuteMultiConfigQuery() As MultiConfigQueryResult
			Dim strAPIName As String

			strAPIName = "MultiConfigQuery"
			' CountOnly picks "MultiConfigQuery" or "MultiConfigQueryCount".
			If mblnCountOnly Then
				strAPIName += "Count"
			End If

			mobjServerRequest.ServerAPI = strAPIName

			SetUpServerReqAndRunQuery()

			Return New MultiConfigQueryResult(mobjServerRequest)
		End Function

		Public Sub RemoveQueryConfiguration()
			Dim nodQueryConfigurations As Xml.XmlNode

			nodQueryConfigurations = mobjServerRequest.Request.SelectSingleNode("/Query/SessionInfo/ConfigurationQuery")
			' The loop walks backwards because ChildNodes is live: each removal shifts later
			' indexes down, and a forward loop would skip every second node. The
			' ConfigurationQuery node must exist.
			For reverseI As Integer = nodQueryConfigurations.ChildNodes.Count - 1 To 0 Step -1
				nodQueryConfigurations.RemoveChild(nodQueryConfigurations.ChildNodes(reverseI))
			Next
		End Sub

		Public Sub QueryForRelationshipsOnly()
			mobjServerRequest.AddQueryElement("RelationsOnly", Boolean.TrueString)
		End Sub

		''' <summary>
		''' Implementation of Query paging that optimises a query across multiple configurations and interogates the database via page queries 
		''' </summary>
		''' <param name="pintPageCount">the size of database query across the allocated number of pages</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function PageQueryExecuteMultiConfigQuery(ByVal pintPageCount As Integer, ByVal pblnDisplayInOneWindow As Boolean) As MultiConfigPageQueryResult
			Return PageQueryExecuteMultiConfigQuery(pintPageCount, pblnDisplayInOneWindow, False, False)
		End Function

		''' <summary>
		''' Implementation of Query paging that optimises a query across multiple configurations and interogates the database via page queries 
		''' </summary>
		''' <param name="pintPageCount">the size of database query across the allocated number of pages</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function PageQueryExecuteMultiConfigQuery(ByVal pintPageCount As Integer, ByVal pblnDisplayInOneWindow As Boolean, ByVal pblnHonourQueryLimit As Boolean) As MultiConfigPageQueryResult
			Return PageQueryExecuteMultiConfigQuery(pintPageCount, pblnDisplayInOneWindow, pblnHonourQueryLimit, False)
		End Function

		''' <summary>
		''' Implementation of Query paging that optimises a query across multiple configurations and interogates the database via page queries 
		''' </summary>
		''' <param name="pintPageCount">the size of database query across the allocated number of pages</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function PageQueryExecuteMultiConfigQuery(ByVal pintPageCount As Integer, ByVal pblnDisplayInOneWindow As Boolean, ByVal pblnHonourQueryLimit As Boolean, ByVal pblnDisplayInLightView As Boolean) As MultiConfigPageQueryResult
			' This method cannot reuse SetUpServerReqAndRunQuery, because the paging elements
			' below must be added before Execute runs. The configuration steps are therefore
			' repeated here in the same order.
			If pblnDisplayInLightView Then
				mobjServerRequest.ServerAPI = "MultiConfigPageQueryLite"
			Else
				mobjServerRequest.ServerAPI = "MultiConfigPageQuery"
			End If


			'Multiconfig querys require different condiguration filter value
			'Pops filter to query node in server request, then inserts config filter from client
			'Flow control to undo config filter override
			If mobjQueryConfigBehaviour <> ConfigBehaviour.NullConfigQuery And mobjServerRequest.Request.SelectSingleNode("Query/Method").InnerText.StartsWith("MultiConfig") Then
				mnodQueryContainer.AppendChild(mobjServerRequest.Request.ImportNode(Me.Session.ConfigurationMultiQuery.GetObjectsNode(), True))
				'remove query filter from server request 
				RemoveQueryConfiguration()
			End If

			Dim nullConfig As Boolean = False
			If mobjQueryConfigBehaviour = ConfigBehaviour.NullConfigQuery Then
				nullConfig = True
			End If

			If mobjServerRequest.Request.SelectSingleNode("/Query/NullConfigQuery") Is Nothing Then
				mobjServerRequest.AddQueryElement("NullConfigQuery", nullConfig.ToString)
			End If

			' The page size is sent as given; no range check is made here.
			mobjServerRequest.AddQueryElement("PageQuerySize", pintPageCount.ToString)
			mobjServerRequest.AddQueryElement("PageQueryDisplayOneWindow", pblnDisplayInOneWindow.ToString)
			' HonourQueryLimit is sent only when True; leaving it out leaves the server's own
			' default in place.
			If pblnHonourQueryLimit Then
				mobjServerRequest.AddQueryElement("HonourQueryLimit", pblnHonourQueryLimit.ToString)
			End If
			' Multiple object views are suppressed only when the session does not open a window
			' per configuration and the session asks for suppression.
			If Session.DisplayWindowPerConfig = False AndAlso Session.SuppressMultipleObjectQueryScope = True Then
				mobjServerRequest.AddQueryElement("SuppressMultipleObjectViews", Boolean.TrueString.ToString)
			End If
			mobjServerRequest.Execute()

			' The result keeps this request and the page size so the caller can run further pages.
			Return New MultiConfigPageQueryResult(pintPageCount, mobjServerRequest, Me)
		End Function

#End Region

	End Class

End Namespace
