Imports SPF.Client.Common
Imports SPF.Client.Schema.Collection.QueryExtension
Imports System.Configuration
Imports System.IO
Imports System.Threading
Imports System.Web.Services.Protocols
Imports System.Xml
Imports SPF.Client.Configuration
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Interface
Imports SPF.Client.Schema.Model

Namespace Administration

	''' -----------------------------------------------------------------------------
	''' Project	 : SPFClient.Administration
	''' Class	 : ServerRequest
	''' 
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Objects of this class provide a means between client originated requests
	''' for SPF objects, data sets, etc., and the server.  Every Remote server call
	''' should be performed by using a "ServerRequest" object.
	''' </summary>
	''' <remarks>
	''' The desire is to minimize round-trips, where 1 round trip == 1 call to server, from
	''' the client.  This allows the developer to be more aggressive in retrieving data in a
	''' one shot, versus piece meal.  Its also anticipated that the server will be smart enough
	''' to optimize regions of the code that handle separate request types, combined within
	''' 1 Server Request, if they are common to each request type.
	''' </remarks>
	Public Class ServerRequest
		Private mobjSession As SPFSession
		Private mobjRequest As XmlDocument
		Private mobjResponse As XmlDocument
		Private mobjNewItemsContainer As ObjectDictionary
		Private mintTimeout As Integer
		Private mobjException As Exception
		Public Enum CaseSensitivityOptions
			DatabaseDefault = 0
			Insensitive = 1
			Sensitive = 2
		End Enum


		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Public constructor for the ServerRequest object, which helps to create a serv request 
		''' </summary>
		''' <param name="pobjSession">The SPFSession object that encapsulates a conversation between 
		''' the <b>SPFClient</b> and <b>SPFServer</b> components.</param>
		''' <param name="pstrServerAPI">A <b>String</b> containing the name of the Server function to execute.
		''' This value is added to the request as the <b>Method/FunctionName</b> element.
		''' </param>
		''' -----------------------------------------------------------------------------
		Public Sub New(ByVal pobjSession As SPFSession, _
		  ByVal pstrServerAPI As String)
			Me.New(pobjSession, pstrServerAPI, "VBCLIENT", Client.Forms.SPFComponentType.None, False)
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Public constructor for the ServerRequest object.
		''' <remarks>
		''' Will now default the configuration used to retrieve objects to what is selected in the client.
		''' </remarks>
		''' </summary>
		''' <param name="pobjSession">The SPFSession object that encapsulates a conversation
		''' between the <b>SPFClient</b> and <b>SPFServer</b> components.</param>
		''' <param name="pstrServerAPI">A <b>String</b> containing the name of the Server
		''' function to execute. This value is added to the request as the <b>Method/FunctionName</b> element.</param>
		''' <param name="pblnQueryInSelectedConfigsOnly">A <b>boolean</b> indicating that all objects retrieved using
		''' Query methods (such as <b>GetRootPagesBySearchCriteria</b>, <b>GetPagesBySearchCriteria</b>, etc)
		''' are only to be retrieved in those <see cref="Configuration.SPFConfiguration">Configurations</see>
		''' currently selected in the <b>SPFClient</b> Component</param> 
		''' <remarks>
		''' This parameter
		''' is used at the time of construction <b>only</b>.</remarks>
		''' -----------------------------------------------------------------------------
		Public Sub New(ByVal pobjSession As SPFSession, _
		 ByVal pstrServerAPI As String, _
		 ByVal pblnQueryInSelectedConfigsOnly As Boolean)
			Me.New(pobjSession, pstrServerAPI, "VBCLIENT", Client.Forms.SPFComponentType.None, pblnQueryInSelectedConfigsOnly)
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Public constructor for the ServerRequest object.
		''' </summary>
		''' <param name="pobjSession">The SPFSession object that encapsulates a conversation
		''' between the <b>SPFClient</b> and <b>SPFServer</b> components.</param>
		''' <param name="pstrServerAPI">A <b>String</b> containing the name of the Server
		''' function to execute. This value is added to the request as the <b>Method/FunctionName</b> element.</param>
		''' <param name="pstrCalledFrom">Represents the function this server method is being invoked from. Depending on the Server configuration, additional information may be recorded in the SPFLogin table for auditing or other purposes.</param>
		''' <param name="ptypCalledFromDialog">Represents the Dialog/Form that is issuing this request</param>
		''' -----------------------------------------------------------------------------
		Public Sub New(ByVal pobjSession As SPFSession, _
				ByVal pstrServerAPI As String, _
				ByVal pstrCalledFrom As String, _
				ByVal ptypCalledFromDialog As Client.Forms.SPFComponentType, _
				ByVal pblnQueryInSelectedConfigsOnly As Boolean)
			Dim nodReqHead As XmlElement
			Dim nodReqTail As XmlElement

			' define session
			mobjSession = pobjSession

			nodReqHead = Request.AppendChild(Request.CreateElement("Query"))

			' set the name of the server api method we wish to use
			ServerAPI = pstrServerAPI

			nodReqTail = nodReqHead.AppendChild(Request.ImportNode(Session.GetNode(pblnQueryInSelectedConfigsOnly).CloneNode(True), True))
			nodReqTail.AppendChild(Request.CreateElement("OrigMethodName")).InnerText = pstrServerAPI
			nodReqTail.AppendChild(Request.CreateElement("CalledFrom")).InnerText = pstrCalledFrom
			nodReqTail.AppendChild(Request.CreateElement("UserName")).InnerText = Session.User.SPFLoginName
			nodReqTail.AppendChild(Request.CreateElement("CMaxSQLLimit")).InnerText = Session.User.SPFMaximumSQLLimit.ToString

			nodReqTail.AppendChild(Request.CreateElement("CalledFromDialog")).InnerText = [Enum].GetName(GetType(Client.Forms.SPFComponentType), ptypCalledFromDialog)

			If Session.ApplyCaseSensitivity Then
				If Session.CaseSensitive Then
					nodReqTail.AppendChild(Request.CreateElement("CaseSensitivity")).InnerText = CaseSensitivityOptions.Sensitive.ToString
				Else
					nodReqTail.AppendChild(Request.CreateElement("CaseSensitivity")).InnerText = CaseSensitivityOptions.Insensitive.ToString
				End If
			Else
				nodReqTail.AppendChild(Request.CreateElement("CaseSensitivity")).InnerText = CaseSensitivityOptions.DatabaseDefault.ToString
			End If

			nodReqTail.AppendChild(Request.CreateElement("EdgeLookAheadOff")).InnerText = Session.EdgeLookAheadOff.ToString
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Returns a reference to the <see cref="SPFSession">SPFSession</see> object 
		''' associated with this ServerRequest
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public ReadOnly Property Session() As SPFSession
			Get
				Return mobjSession
			End Get
		End Property


		''' -----------------------------------------------------------------------------
		''' <summary>
		''' This readonly property returns the xml request sent to the server for execution.  This value
		''' is set as part of the initial conversation.
		''' </summary>
		Public ReadOnly Property Request() As XmlDocument
			Get
				If mobjRequest Is Nothing Then
					mobjRequest = New XmlDocument
				End If
				Return mobjRequest
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' This readonly property returns the xml-based response from the last time the 
		''' Execute method was called. NULL or empty value if no response have been regsitered
		''' in the class.
		''' </summary>
		Public ReadOnly Property Response() As XmlDocument
			Get
				Return mobjResponse
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets or Sets the Server API associated with this Server Request.  The returned value
		''' is the name of the Method as parsed from the Request Xml.  An Empty value is
		''' returned if 
		''' <list type="bullet">
		''' <item> The Request Xml has not been initialized yet</item>
		''' <item>Or the Request.SelectSingleNode("/Query/Method") node can not be located.</item>
		''' </list>
		''' When set, the Method element/node is created or updated with the incoming ServerAPI name.
		''' The incoming value is not checked for Nothing or empty string.
		''' </summary>
		Public Property ServerAPI() As String
			Get
				Dim nodMethod As System.Xml.XmlElement

				nodMethod = Request.SelectSingleNode("/Query/Method")

				If Not nodMethod Is Nothing Then
					Return nodMethod.InnerText
				Else
					Return Nothing
				End If
			End Get
			Set(ByVal Value As String)
				Dim nodMethod As System.Xml.XmlElement
				nodMethod = Request.SelectSingleNode("/Query/Method")

				If Not nodMethod Is Nothing Then
					nodMethod.InnerText = Value
				Else
					Request.SelectSingleNode("/Query").AppendChild(Request.CreateElement("Method")).InnerText = Value
				End If
			End Set
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Contains the items created during an Insert operation.  
		''' </summary>
		''' <remarks>
		''' If the request type was
		''' modification or retrieval of update this value is NULL of Empty.
		''' </remarks>
		Public ReadOnly Property NewItems() As IObjectDictionary
			Get
				Return mobjNewItemsContainer
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Property to get or set the HttpSubmitTimeout as defined by the SPFCommunication 
		''' object.
		''' </summary>
		''' <value>A double specifying the timeout period for a request to the server 
		''' To use this feature the <b>DebugLevel</b> in the client should be set to &gt; 0.</value>
		''' <remarks>
		''' Uses the value in Session.SPFConnection.
		''' </remarks>
		<System.ComponentModel.Category("Debugging"), _
		 System.ComponentModel.DefaultValue(GetType(Integer), "600000")> _
		Public Property HttpSubmitTimeout() As Integer
			Get
				Return Session.SPFConnection.HttpSubmitTimeout
			End Get
			Set(ByVal pintHttpSubmitTimeout As Integer)
				Session.SPFConnection.HttpSubmitTimeout = pintHttpSubmitTimeout
			End Set
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Adds a Query Element to the server request object using the parameters value pair.
		''' </summary>
		''' <param name="pstrXMLName">The desired XMLName</param>
		''' <param name="pstrValue">The value that the element and be set to</param>
		Public Sub AddQueryElement(ByVal pstrXMLName As String, ByVal pstrValue As String)
			Dim nodElement As XmlNode

			nodElement = Request.SelectSingleNode("/Query").AppendChild(Request.CreateElement(pstrXMLName))
			If Not pstrValue Is Nothing Then
				nodElement.InnerText = pstrValue
			Else
				nodElement.InnerText = ""
			End If
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Adds a Query node to the server request xml object.  No checking as to proper schema or valid values
		''' are performed by this object.
		''' 
		''' </summary>
		''' <param name="pnodXMLNode">Node to add to the Query XML</param>
		Public Sub AddQueryElement(ByVal pnodXMLNode As XmlNode)
			If pnodXMLNode.OwnerDocument Is Request Then
				Request.SelectSingleNode("/Query").AppendChild(pnodXMLNode)
			Else
				Request.SelectSingleNode("/Query").AppendChild(Request.ImportNode(pnodXMLNode, True))
			End If

		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Provides a mechanism to execute a server request from a previously created 
		''' server request object
		''' </summary>
		''' <remarks>
		''' The Server Request object's <see cref="HttpSubmitTimeout">HttpSubmitTimeout</see>
		''' is used as the defined timeout.
		''' </remarks>
		''' -----------------------------------------------------------------------------
		Public Sub Execute()
			Execute(Session.SPFConnection.HttpSubmitTimeout)
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Overload of Execute that was added to simulate the behavior of ExecAsync
		''' </summary>
		''' <param name="pintTimeOut">This provides the amount of time we wish to wait for the
		''' server to respond to the current transmission</param>
		''' <remarks>
		''' This functions parameter is used instead of the property
		''' imbedded into the class.
		''' The request runs on a separate thread to prevent the hourglass/mouse from becoming unresponsive while we sit waiting for a response
		''' </remarks>
		Public Sub Execute(ByVal pintTimeOut As Integer)
			Dim objThread As Threading.Thread
			Dim objStopWatch As Stopwatch
			Dim objRefreshStopWatch As Stopwatch
			Dim dblFileLengthInKB As Double
			Dim objFileInfo As System.IO.FileInfo
			Dim strFullFile As String
			Dim strCRLF As String
			Dim strServerTime As String
			Dim objObjectContainerLoadedFromNewItems As ObjectDictionary
			Dim objColumnContainer As IObjectDictionary
			Dim objObjectContainerLoadedFromUpdatedItems As ObjectDictionary
			Dim objObjectContainerLoadedFromRefreshItems As ObjectDictionary
			Dim objItemLoaded As Schema.Interface.IObject
			Try
				If Session.DebugLevel Then Request.Save(Session.DebugLogDirectory & "\" & ServerAPI & "req.xml")
				mintTimeout = pintTimeOut
				mobjException = Nothing
				objThread = New Threading.Thread(AddressOf ProcessServerRequest)
				objStopWatch = New Stopwatch
				objStopWatch.Start()
				objThread.Start()
				objRefreshStopWatch = New Stopwatch
				objRefreshStopWatch.Start()
				While objThread.IsAlive
					objRefreshStopWatch.Stop()
					If objRefreshStopWatch.ElapsedMilliseconds > 200 Then
						Session.OnDoParentRepaint()
						objRefreshStopWatch.Reset()
					End If
					objRefreshStopWatch.Start()
					System.Threading.Thread.Sleep(1)
				End While
				objStopWatch.Stop()

				If Not mobjException Is Nothing Then Throw mobjException

				If Session.DebugLevel Then

					strFullFile = Session.DebugLogDirectory & "\" & ServerAPI & "rep.xml"
					Response.Save(strFullFile)
					strServerTime = String.Empty
					If Response.SelectSingleNode("/Reply").Attributes("ServerTime") IsNot Nothing Then
						strServerTime = Response.SelectSingleNode("/Reply").Attributes("ServerTime").Value

					ElseIf Response.SelectSingleNode("/Reply/ServerTime") IsNot Nothing Then
						strServerTime = Response.SelectSingleNode("/Reply/ServerTime").FirstChild.Value
					End If

					objFileInfo = New FileInfo(strFullFile)
					dblFileLengthInKB = Math.Round(objFileInfo.Length / 1024, 0)
					strCRLF = ServerAPI & "," & dblFileLengthInKB.ToString & "," & strServerTime & "," & objStopWatch.Elapsed.TotalSeconds.ToString & vbCrLf
					IO.File.AppendAllText(Session.DebugLogDirectory & "\SPFServerRequestLog.csv", strCRLF)
				End If

				If Response.SelectSingleNode("/Reply/Success/UpdatedItems") IsNot Nothing Then

					FilterEdgesUsingTerminatedRels(Response)
					objObjectContainerLoadedFromUpdatedItems = Session.InstantiateContainer(Response.SelectSingleNode("/Reply/Success/UpdatedItems"))

					'  If SPFColumnSets are coming back from the server, then remove it
					'  from the ColumnHeaderCollectionGroup so it will not show the outdated cached
					'  copy from the next call to ColumnHeaderCollectionGroup
					objColumnContainer = objObjectContainerLoadedFromUpdatedItems.Items(QueryTypes.ClassDefinitionUID, "SPFColumnSet")
					If objColumnContainer.Count > 0 Then
						For Each objItemLoaded In objColumnContainer
							If Session.ColumnHeaderCollectionGroup.ContainsByObid(objItemLoaded.OBID) Then
								Session.ColumnHeaderCollectionGroup.Remove(objItemLoaded.OBID)
							End If
						Next
					End If
				End If

				If Response.SelectSingleNode("/Reply/RefreshItems") IsNot Nothing Then
					objObjectContainerLoadedFromRefreshItems = Session.InstantiateContainer(Response.SelectSingleNode("/Reply/RefreshItems"))

					'  If SPFColumnSets are coming back from the server, then remove it
					'  from the ColumnHeaderCollectionGroup so it will not show the outdated cached
					'  copy from the next call to ColumnHeaderCollectionGroup
					objColumnContainer = objObjectContainerLoadedFromRefreshItems.Items(QueryTypes.ClassDefinitionUID, "SPFColumnSet")
					If objColumnContainer.Count > 0 Then
						For Each objItemLoaded In objColumnContainer
							If Session.ColumnHeaderCollectionGroup.ContainsByObid(objItemLoaded.OBID) Then
								Session.ColumnHeaderCollectionGroup.Remove(objItemLoaded.OBID)
							End If
						Next
					End If
				End If

				If Response.SelectSingleNode("/Reply/Success/CreatedItems") IsNot Nothing Then
					objObjectContainerLoadedFromNewItems = Session.InstantiateContainer(Response.SelectSingleNode("/Reply/Success/CreatedItems"))

					If objObjectContainerLoadedFromNewItems IsNot Nothing Then

						If mobjNewItemsContainer Is Nothing Then mobjNewItemsContainer = New ObjectDictionary(Session)
						mobjNewItemsContainer.AddRangeUniquely(objObjectContainerLoadedFromNewItems)

						If objObjectContainerLoadedFromNewItems.Count > 0 Then
							Session.ShowNewObjects(objObjectContainerLoadedFromNewItems)
							For Each objObjectLoaded As Schema.Interface.IObject In objObjectContainerLoadedFromNewItems
								If objObjectLoaded.ClassDefinitionUID = "Rel" Then
									Dim objRel As Schema.Interface.IRel = objObjectLoaded.Interfaces("IRel")
									Dim objEnd1 As Schema.Interface.IObject = objRel.GetEnd1
									Dim objEnd2 As Schema.Interface.IObject = objRel.GetEnd2
									If objEnd1 IsNot Nothing Then

										objEnd1.HasCachedRHMThenSetOutOfDate()
										RefreshRelEndObject(objEnd1)
									End If

									If objEnd2 IsNot Nothing Then

										objEnd2.HasCachedRHMThenSetOutOfDate()
										RefreshRelEndObject(objEnd2)
									End If
								End If
							Next
						End If
					End If
				End If

				If Response.SelectSingleNode("/Reply/NewItems") IsNot Nothing Then
					Dim objObjectContainerLoadedFromNewItemsNode As ObjectDictionary = Session.InstantiateContainer(Response.SelectSingleNode("/Reply/NewItems"))

					If objObjectContainerLoadedFromNewItemsNode IsNot Nothing Then
						If mobjNewItemsContainer Is Nothing Then mobjNewItemsContainer = New ObjectDictionary(Session)
						mobjNewItemsContainer.AddRangeUniquely(objObjectContainerLoadedFromNewItemsNode)

						If objObjectContainerLoadedFromNewItemsNode.Count > 0 Then
							Session.ShowNewObjects(objObjectContainerLoadedFromNewItemsNode)
							For Each objItemLoaded In objObjectContainerLoadedFromNewItemsNode
								If objItemLoaded.ClassDefinitionUID = "Rel" Then
									Dim objRel As Schema.Interface.IRel = objItemLoaded.Interfaces("IRel")
									Dim objEnd1 As Schema.Interface.IObject = objRel.GetEnd1
									Dim objEnd2 As Schema.Interface.IObject = objRel.GetEnd2
									If objEnd1 IsNot Nothing Then

										objEnd1.HasCachedRHMThenSetOutOfDate()
										RefreshRelEndObject(objEnd1)
									End If

									If objEnd2 IsNot Nothing Then

										objEnd2.HasCachedRHMThenSetOutOfDate()
										RefreshRelEndObject(objEnd2)
									End If
								End If
							Next
						End If

					End If
				End If

				If Response.SelectSingleNode("/Reply/DeletedItems") IsNot Nothing Then

					Dim nodDeletedNode As XmlNode
					For Each nodDeletedNode In Response.SelectSingleNode("/Reply/DeletedItems").ChildNodes

						If nodDeletedNode.Name.Equals("Structure", StringComparison.InvariantCultureIgnoreCase) Then
							'if it is the Position Structure Node, we skip it. In Edit mode, it may come down as the 1st delete node
							Continue For
						End If
						Dim intOBID As String = CType(nodDeletedNode.SelectSingleNode("IObject/@OBID"), XmlAttribute).Value

						If Session.MasterCollection.Contains(intOBID) Then
							Dim ni As XmlElement = Nothing
							Dim objCachedDeletedObj As IObject = Session.MasterCollection.Item(intOBID)

							If Not (objCachedDeletedObj Is Nothing) Then
								objCachedDeletedObj.Refresh(ni, Nothing)
								ProcessEndObjectForDeletedRel(nodDeletedNode)
							End If
						End If
					Next
				End If

				If Response.SelectSingleNode("/Reply/Success/ProcessedInstructions") IsNot Nothing Then
					Dim nodInstruction As XmlNode
					For Each nodInstruction In Response.SelectSingleNode("/Reply/Success/ProcessedInstructions").ChildNodes
						Select Case nodInstruction.Name
							Case "DeleteInstruction"
								ProcessDeleteInstructionNode(nodInstruction)
						End Select
					Next
				End If
			Catch soapEx As SoapException
				Throw SPFServerException.Create(New SoapExceptionHelper(soapEx))
			End Try

		End Sub

		Private Sub ProcessEndObjectForDeletedRel(ByVal pnodItemDeleted As XmlNode)
			If pnodItemDeleted.Name = "Rel" Then
				Dim strEnd1Obid As String = CType(pnodItemDeleted.SelectSingleNode("IRel/@UID1"), XmlAttribute).Value
				Dim nodItemEnd1Node As XmlNode = pnodItemDeleted.ParentNode.SelectSingleNode("*/IObject[@UID='" & strEnd1Obid & "']")
				If nodItemEnd1Node Is Nothing Then
					RefreshRelEndObject(strEnd1Obid)
				End If
				Dim strEnd2Obid As String = CType(pnodItemDeleted.SelectSingleNode("IRel/@UID2"), XmlAttribute).Value
				Dim nodItemEnd2Node As XmlNode = pnodItemDeleted.ParentNode.SelectSingleNode("*/IObject[@UID='" & strEnd2Obid & "']")
				If nodItemEnd2Node Is Nothing Then
					RefreshRelEndObject(strEnd2Obid)
				End If
			End If
		End Sub


		Private Sub ProcessServerRequest()
			Try
				Dim objServer As SPFWebService
				Dim nodResp As XmlElement
				objServer = New SPFWebService(Session.SPFConnection.ServerVirDir & "ServerRequest.asmx", mintTimeout, Session.SPFConnection.Servers.SelectedServer.Credentials)

				nodResp = objServer.ProcessRequest(Request.FirstChild)

				' define this server request's response xml from the specifed node
				mobjResponse = nodResp.OwnerDocument
				mobjResponse.AppendChild(nodResp)
			Catch ex As Exception
				mobjException = ex
			End Try
		End Sub

		Private Sub ProcessDeleteInstructionNode(ByVal pnodDeleteInstruction As XmlNode)

			Dim objDeleteRefObject As Schema.Interface.IObject
			Dim strClassDefUID As String = Nothing
			Dim strRefUID As String
			Dim strRefUID1 As String
			Dim strRefUID2 As String

			If pnodDeleteInstruction.SelectSingleNode("IRefObject/@RefClass") IsNot Nothing Then
				strClassDefUID = pnodDeleteInstruction.SelectSingleNode("IRefObject/@RefClass").Value
			End If
			strRefUID = CType(pnodDeleteInstruction.SelectSingleNode("IRefObject/@RefUID"), XmlAttribute).Value
			objDeleteRefObject = Session.MasterCollection.GetByUID(strRefUID)

			If Not objDeleteRefObject Is Nothing Then
				objDeleteRefObject.Refresh(CType(Nothing, XmlElement), Nothing)
			End If
			If (Not String.IsNullOrEmpty(strClassDefUID)) AndAlso (strClassDefUID = "Rel") Then
				If Not pnodDeleteInstruction.SelectSingleNode("IRefObject/@RefUID1") Is Nothing Then
					strRefUID1 = pnodDeleteInstruction.SelectSingleNode("IRefObject/@RefUID1").Value
					RefreshRelEndObject(strRefUID1)
				End If
				If Not pnodDeleteInstruction.SelectSingleNode("IRefObject/@RefUID2") Is Nothing Then
					strRefUID2 = pnodDeleteInstruction.SelectSingleNode("IRefObject/@RefUID2").Value
					RefreshRelEndObject(strRefUID2)
				End If
			End If

		End Sub

		Private Sub RefreshRelEndObject(ByVal pstrRefreshTargetUID As String)
			Dim objObjectFromCache As Schema.Interface.IObject
			objObjectFromCache = Session.MasterCollection.GetByUID(pstrRefreshTargetUID)
			RefreshRelEndObject(objObjectFromCache)
		End Sub

		Private Sub RefreshRelEndObject(ByVal pobjRelEndObject As Schema.Interface.IObject)
			Dim objComplexObjects As IObjectDictionary
			Dim objComplexObject As IObject

			If pobjRelEndObject IsNot Nothing Then
				objComplexObjects = pobjRelEndObject.GetComplexObjects()
				If (Not objComplexObjects Is Nothing) AndAlso (objComplexObjects.Count > 0) Then
					For Each objComplexObject In pobjRelEndObject.GetComplexObjects

						objComplexObject.Refresh(objComplexObject.GetNode(), Nothing)
					Next
				Else
					pobjRelEndObject.Refresh(pobjRelEndObject.GetNode(), Nothing)
				End If
			End If
		End Sub


		'There is a mechanism for server to return terminated rels which is it returns the delete instructions for relationship in delete responses
		'The server code that can cause relationship to be terminated: RelEndObject.TerminateRel performed client side during save, operations that delete relationship on server side, such as Reorder (which delete and insert new A_REPORTSTO rels to persist the order), importing by column values from browser crosstab, etc.
		'We need to leverage this information to support the volatile relationship and manually expanded edge types that all open segments client side rels must be reexpanded for the end objects before or after the deletion.
		'To make it very generic, ServerRequest cleans up the relationship on all the updated end objects of manually expanded open segments that no longer have the terminated rels associated with them  (actually just all the open segments at the time of this call).  
		'There are only server calls that would, at the same time, returns the delete instructions for relationship in delete responses and has updated objects in the response payload.  And all other server call that returns updated objects does not return relationship delete instructions.  We cannot have both calls, otherwise we will be removing the open segment edges that still exist from the cache, because those multi-level relationship parameters are constructed client side from object and hence does not have any knowledge whether the "Parent->A_REPORTSTO->Person" is attached the same person anymore.  
		'By having this code we are aggressively processing terminated and/or reordered rels from the server before any other new objects and updated objects from the response.  But, again, there is no server call that would return all three, it is somewhat safe to make this change.
		Private Sub FilterEdgesUsingTerminatedRels(ByVal pdomResponse As XmlDocument)
			If (Me.Response.SelectSingleNode("/Reply/Success/ProcessedInstructions") IsNot Nothing) Then
				Dim lstProcessedTerminateRelSignatures As List(Of RelSignatureDetail) = New List(Of RelSignatureDetail)
				Dim nodInstruction As XmlNode
				For Each nodInstruction In Me.Response.SelectSingleNode("/Reply/Success/ProcessedInstructions").ChildNodes
					Select Case nodInstruction.Name
						Case "DeleteInstruction"
							Dim strReferenceClassDefUID As String = Nothing
							If nodInstruction.SelectSingleNode("IRefObject/@RefClass") IsNot Nothing Then
								strReferenceClassDefUID = CType(nodInstruction.SelectSingleNode("IRefObject/@RefClass"), XmlAttribute).Value
							End If
							If (Not String.IsNullOrEmpty(strReferenceClassDefUID)) AndAlso (strReferenceClassDefUID.Equals("Rel", StringComparison.InvariantCultureIgnoreCase)) Then
								Dim strTerminatedRelUID As String = Nothing	 'The UID is only used in processing deleting a rel of same pair of end objects, so that the filtered old rel in the end object cache will not be removed from the end object cache.
								Dim strTerminatedRelDefUID As String = Nothing
								Dim strTerminatedRelUID1 As String = Nothing
								Dim strTerminatedRelUID2 As String = Nothing
								If nodInstruction.SelectSingleNode("IRefObject/@RefUID") IsNot Nothing Then
									strTerminatedRelUID = CType(nodInstruction.SelectSingleNode("IRefObject/@RefUID"), XmlAttribute).Value
								End If
								If nodInstruction.SelectSingleNode("IRefObject/@RefDefUID") IsNot Nothing Then
									strTerminatedRelDefUID = CType(nodInstruction.SelectSingleNode("IRefObject/@RefDefUID"), XmlAttribute).Value
								End If
								If nodInstruction.SelectSingleNode("IRefObject/@RefUID1") IsNot Nothing Then
									strTerminatedRelUID1 = CType(nodInstruction.SelectSingleNode("IRefObject/@RefUID1"), XmlAttribute).Value
								End If
								If nodInstruction.SelectSingleNode("IRefObject/@RefUID2") IsNot Nothing Then
									strTerminatedRelUID2 = CType(nodInstruction.SelectSingleNode("IRefObject/@RefUID2"), XmlAttribute).Value
								End If
								If strTerminatedRelDefUID IsNot Nothing AndAlso strTerminatedRelUID1 IsNot Nothing AndAlso strTerminatedRelUID2 IsNot Nothing Then
									Dim objTerminatedRelSignature As RelSignatureDetail = New RelSignatureDetail()
									objTerminatedRelSignature.UID = strTerminatedRelUID
									objTerminatedRelSignature.UID1 = strTerminatedRelUID1
									objTerminatedRelSignature.UID2 = strTerminatedRelUID2
									objTerminatedRelSignature.DefUID = strTerminatedRelDefUID
									lstProcessedTerminateRelSignatures.Add(objTerminatedRelSignature)
								End If
							End If
					End Select
				Next
				If lstProcessedTerminateRelSignatures Is Nothing OrElse lstProcessedTerminateRelSignatures.Count = 0 Then
					Return
				End If
				Dim nodNewOrUpdatedNode As XmlNode
				For Each nodNewOrUpdatedNode In Me.Response.SelectSingleNode("/Reply/Success/UpdatedItems").ChildNodes
					If nodNewOrUpdatedNode.Name = "Rel" Then
						'Skip the handling of updated rels marked as deleted (terminated non-recursively), they will not return terminated rels
					Else
						Dim strOBID As String = Nothing
						If (Not nodNewOrUpdatedNode.SelectSingleNode("IObject/@OBID") Is Nothing) Then
							strOBID = CType(nodNewOrUpdatedNode.SelectSingleNode("IObject/@OBID"), XmlAttribute).Value
						End If
						If (Not Session.MasterCollection.Contains(strOBID)) Then
							Continue For 'This should not happen, all non-rel object in response, either new or updated object, should already have been cached.
						End If
						Dim objUpdatedNode As Schema.Interface.IObject = Session.MasterCollection(strOBID)
						If (objUpdatedNode Is Nothing) Then
							Continue For 'This should not happen, all non-rel object in response, either new or updated object, should already have been cached.
						End If
						Dim objTerminatedRelSignature As RelSignatureDetail
						For Each objTerminatedRelSignature In lstProcessedTerminateRelSignatures
							objUpdatedNode.RemoveEdgesUsingTerminatedRel(objTerminatedRelSignature)
						Next
					End If
				Next
			End If
		End Sub


		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Use this function to indicate if the Response to this request object
		''' contains a failure.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Function HasFailures() As Boolean
			Return Response.SelectNodes("/Reply/FailedItems/*").Count > 0
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Retrieves the first failure <see cref="Schema.Model.LoadException">LoadException</see> in this objects
		''' response.  This call is usually used in conjunction with
		''' the HasFailures call and can be ignored if HasFailures is False.
		''' </summary>
		''' <returns>An <see cref="Schema.Model.LoadException">LoadException</see>.  If no failure occured this is Nothing</returns>
		''' -----------------------------------------------------------------------------
		Public Function GetFailureException() As Exception
			Dim objException As Exception = Nothing
			Dim arlExceptions As ArrayList = GetFailureExceptions()

			If arlExceptions.Count > 0 Then
				objException = arlExceptions.Item(0)
			End If
			Return objException
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Retrieves the complete list of failure <see cref="Schema.Model.LoadException">LoadExceptions</see> 
		''' in this objects response.  This call is usually used in conjunction with
		''' the HasFailures call and can be ignored if HasFailures is False.
		''' </summary>
		''' <returns>An <see cref="Schema.Model.LoadException">LoadException</see>.  If no failure occured this is Nothing</returns>
		''' -----------------------------------------------------------------------------
		Public Function GetFailureExceptions() As ArrayList
			Dim arlExceptions As New ArrayList
			Dim lngFailureCount As Integer

			lngFailureCount = Response.SelectNodes("/Reply/FailedItems/*").Count

			For Each nodFailureLoadResult As XmlNode In Response.SelectNodes("/Reply/FailedItems/LoadResult")
				For Each nodFailureException As XmlNode In CType(nodFailureLoadResult, XmlElement).GetElementsByTagName("ObjectException")
					Dim objException As LoadException = LoadException.CreateException(nodFailureException)
					For Each nodFailure As XmlNode In CType(nodFailureLoadResult, XmlElement).GetElementsByTagName("ObjectXml")
						Dim objXMLDoc As New XmlDocument
						objXMLDoc.LoadXml(nodFailure.OuterXml)
						objException.ObjectXML = objXMLDoc
					Next
					If Not objException Is Nothing Then arlExceptions.Add(objException)
				Next
			Next
			Return arlExceptions
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Use this function to indicate if the Response to this request object
		''' contains an exception.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Function HasExceptions() As Boolean
			Return Response.SelectNodes("/Reply/Exception").Count > 0
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Retrieves a list of <see cref="Schema.Model.LoadException">LoadExceptions</see> 
		''' in the current response supplied by the server.
		''' </summary>
		''' <returns>An <see cref="Schema.Model.LoadException">LoadException</see>.  If no failure occured this is Nothing</returns>
		''' -----------------------------------------------------------------------------
		Public Function GetExceptions() As ArrayList
			Dim lngExceptionCount As Integer
			Dim objException As LoadException
			Dim arlExceptions As New ArrayList

			lngExceptionCount = Response.SelectNodes("/Reply/Exception").Count

			If lngExceptionCount > 0 Then

				For Each nodException As XmlNode In Response.SelectNodes("/Reply/Exception")
					objException = LoadException.CreateException(nodException)
					If Not objException Is Nothing Then arlExceptions.Add(objException)
				Next

			End If
			Return arlExceptions
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' This method creates a new container and loads with objects found in the 
		''' /Reply/Container node of response.
		''' </summary>
		''' <remarks>This is the most common manner of retrieving results from a Query operation.</remarks>
		''' -----------------------------------------------------------------------------
		Public Function GetItems() As IObjectDictionary

			Return GetItems("Reply/Container", Nothing)
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' This method loads the specified container with objects found the xml 
		''' response's /Reply/Container node.
		''' </summary>
		''' <param name="pobjContainer">The container to load based on /Reply/Container results.</param>
		''' <returns>The specified container with items loaded from the response.</returns>
		''' -----------------------------------------------------------------------------
		Public Function GetItems(ByVal pobjContainer As ContainerObjectDictionary) As IObjectDictionary

			Return GetItems("Reply/Container", pobjContainer)
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' This optional method allows the requester to specify an alternative path to load from rather than
		''' the assumed "Reply/Container" node.
		''' </summary>
		''' <param name="pstrXPath">The xpath to the node to load the objects from.</param>
		''' <returns>A container of objects</returns>
		''' <remarks>This is used to load items from the RefreshItems, NewItems, 
		''' Container, etc.</remarks>
		Public Function GetItems(ByVal pstrXPath As String, ByVal pobjContainer As ContainerObjectDictionary) As IObjectDictionary
			Dim objContainer As IObjectDictionary = Nothing


			If pobjContainer Is Nothing Then
				objContainer = mobjSession.InstantiateContainer(Response.SelectSingleNode(pstrXPath))
			Else
				objContainer = mobjSession.InstantiateObjectsInToContainer(pobjContainer, Response.SelectSingleNode(pstrXPath).ChildNodes)
			End If

			Return objContainer
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' This method is intended to execute a request against the server.
		''' </summary>
		''' <remarks>
		''' The Server Request object's <see cref="HttpSubmitTimeout">HttpSubmitTimeout</see>
		''' is used as the defined timeout.
		''' Initially Exec Async is set up to be a replica of the exec function of server request.  Still the 
		''' process has to be defined Where all elements are set and the function has to be called using the
		''' AddHandler method.
		''' </remarks>
		Public Sub ExecuteAsync()

			ExecuteAsync(Session.SPFConnection.HttpSubmitTimeout)
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Overload of ExecAsync to simulate the behavior of Execute while providing 
		''' the capability to have different timeouts for each calls.
		''' </summary>
		''' <remarks>
		''' This code was originally introduced simulate the behavior of Server.Execute
		''' and to allow for the special changes that Discovery would need to make.
		''' </remarks>
		Public Sub ExecuteAsync(ByVal pintTimeOut As Integer)
			Try
				'  if the DebugLevel >0,then SPFSession will create Documents folder inside the 
				'  Users profile then that path can be used for debugging purposes
				If Session.DebugLevel Then
					Request.Save(Session.DebugLogDirectory & "\" & ServerAPI & "Asyncreq.xml")
				End If
				Dim objServer As New SPFWebService(Session.SPFConnection.ServerVirDir & "ServerRequest.asmx", pintTimeOut, Session.SPFConnection.Servers.SelectedServer.Credentials)

				objServer.ProcessRequestAsync(Request.FirstChild, Nothing)

			Catch soapEx As SoapException
				Throw SPFServerException.Create(New SoapExceptionHelper(soapEx))
			End Try

		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' OnRefreshObjects is called when OLEDB data is changed or manipulated
		''' </summary>
		''' <param name="plstOBIDsToRefresh">The OBID of the object within OLEDB that is
		'''  to be refreshed</param>
		''' <remarks>Works in conjunction with all oledb calls.</remarks>
		''' -----------------------------------------------------------------------------
		Public Sub OnRefreshObjects(ByVal plstOBIDsToRefresh As List(Of String))
			If plstOBIDsToRefresh Is Nothing Then
				Throw New ArgumentException("plstOBIDsToRefresh is nothing")
			End If
			Dim strOBID As String
			Dim objObjectCached As Schema.Interface.IObject
			For Each strOBID In plstOBIDsToRefresh
				objObjectCached = Session.MasterCollection(strOBID)
				objObjectCached.SuppressRefresh = False
				objObjectCached.OnRefresh()
			Next
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Passively calls Query in the OLEDB schema rel cache and clear out the rel from the end object cache if the end object
		''' is also cached.
		''' </summary>
		''' <returns>A list of the OBIDs of the fromEndObject and the toEndObjects in the rel</returns>
		''' <remarks>Works in conjunction with all oledb calls.</remarks>
		''' -----------------------------------------------------------------------------
		Public Function ClearRelsForObjs() As List(Of String)
			Dim lstClearedObjectsInCache As New List(Of String)
			Dim nodMethod As XmlNode = Request.SelectSingleNode("/Query/Method")
			If nodMethod IsNot Nothing Then
				Dim strServerAPIName As String = nodMethod.InnerText
				If strServerAPIName.ToUpperInvariant <> "MULTICONFIGPAGEQUERYLITE" Then
					Dim lstInterestingSPFCIEdgeDefUIDs As List(Of String) = Me.GetSPFCIEdgeDefUIDs()
					If lstInterestingSPFCIEdgeDefUIDs.Count > 0 Then
						' let's only bother with expand for the container objects
						Dim nodContainerObjects As XmlNodeList = Me.Response.SelectNodes("/Reply/Container/Structure/obj/obj")
						Dim nod As XmlNode
						For Each nod In nodContainerObjects
							Dim strOBID As String = CType(nod, XmlElement).GetAttribute("obid")
							If Not lstClearedObjectsInCache.Contains(strOBID) Then
								Dim strClearedObjectsInCache As String = OnRemoveCachedRelationshipForObject(strOBID, lstInterestingSPFCIEdgeDefUIDs)
								If Not String.IsNullOrEmpty(strClearedObjectsInCache) Then
									lstClearedObjectsInCache.Add(strClearedObjectsInCache)
								End If
							End If
						Next
					End If
				End If
			End If
			Return lstClearedObjectsInCache
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' This function is used to actively call expand at objects from those we sent to server.
		''' </summary>
		''' <param name="pstrOBID">Object id</param>
		''' <param name="plstSPFCIEdgeDefUIDs">List of column item edge def uids</param>
		''' <returns>Returns the OBID of the FromEndObject and ToEndObject in a rel</returns>
		''' <remarks>Works in conjunction with all OLEDB calls.</remarks>
		''' <exception cref="System.ArgumentException">If OBID is null or empty</exception>
		''' <exception cref="System.ArgumentException">If edge definition list is empty</exception>
		''' -----------------------------------------------------------------------------
		Private Function OnRemoveCachedRelationshipForObject(ByVal pstrOBID As String, ByVal plstSPFCIEdgeDefUIDs As List(Of String)) As String
			If String.IsNullOrEmpty(pstrOBID) Then
				Throw New ArgumentException("pstrOBID is nothing")
			End If
			If plstSPFCIEdgeDefUIDs Is Nothing Then
				Throw New ArgumentException("plstSPFCIEdgeDefUIDs is nothing")
			End If
			' what we are going to return
			Dim strRemovedFromEndObject As String = String.Empty
			Dim objRelationshipsFromAllEgdeDefEmbedExpand As IRelDictionary = Nothing
			Dim objObjectInCache As Schema.Interface.IObject = Session.MasterCollection(pstrOBID)
			' do we have it in the masterCOllection, should be
			If Not objObjectInCache Is Nothing Then

				Dim strEdgeDefUID As String
				For Each strEdgeDefUID In plstSPFCIEdgeDefUIDs
					Dim objRelationshipsFromOneEdgeDef As IRelDictionary = OnRemoveCachedRelationshipForObjectByEdgeDefUID(objObjectInCache, strEdgeDefUID)
					If objRelationshipsFromAllEgdeDefEmbedExpand Is Nothing Then
						objRelationshipsFromAllEgdeDefEmbedExpand = objRelationshipsFromOneEdgeDef
					ElseIf (objRelationshipsFromOneEdgeDef IsNot Nothing) AndAlso (objRelationshipsFromOneEdgeDef.Count > 0) Then
						objRelationshipsFromAllEgdeDefEmbedExpand.AddRangeUniquely(objRelationshipsFromOneEdgeDef)
					End If
				Next
			End If
			' if we removed anything
			If (objRelationshipsFromAllEgdeDefEmbedExpand IsNot Nothing) AndAlso (objRelationshipsFromAllEgdeDefEmbedExpand.Count > 0) Then
				' just in case we remove at some point
				objObjectInCache.SuppressRefresh = True
				For Each objRelObject As Schema.Interface.IObject In CType(objRelationshipsFromAllEgdeDefEmbedExpand, IDictionary).Values
					Dim objRel As Schema.Interface.IRel = objRelObject.Interfaces("IRel")
					' are we removing this from ....
					Dim objFromEndObj As Schema.Interface.IObject = objRel.GetEnd1
					If objFromEndObj IsNot Nothing Then
						objFromEndObj.GetEnd1Relationships.Remove(objRel)
					End If
					Dim objToEndObj As Schema.Interface.IObject = objRel.GetEnd2
					If objToEndObj IsNot Nothing Then
						objToEndObj.GetEnd2Relationships.Remove(objRel)
					End If
					If Session.MasterCollection.Contains(objRel.IObject.OBID) Then
						Session.MasterCollection.Remove(objRel.IObject.OBID)
					End If
				Next
				' just incase needed later
				strRemovedFromEndObject = pstrOBID
			End If
			Return strRemovedFromEndObject
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' This function is used to actively call expand at objects from those we sent to server.
		''' </summary>
		''' <param name="pobjObjectInCache">The end which we want call expand at</param>
		''' <param name="pstrEdgeDefUID">The ColumnSetEdge path which we use to call expand.</param>
		''' <returns>The relation from calling expand.</returns>
		''' <remarks>Provides a crucial role of clearing cached rel for objects.</remarks>
		''' <exception cref="ArgumentException">If edgeDefUID is null or empty </exception>
		''' <exception cref="ArgumentException">If ObjectInCache is nothing</exception>
		''' -----------------------------------------------------------------------------
		Private Function OnRemoveCachedRelationshipForObjectByEdgeDefUID(ByVal pobjObjectInCache As Schema.Interface.IObject, ByVal pstrEdgeDefUID As String) As IRelDictionary
			If String.IsNullOrEmpty(pstrEdgeDefUID) Then
				Throw New ArgumentException("pstrpstrEdgeDefUIDOBID is nothing")
			End If
			If pobjObjectInCache Is Nothing Then
				Throw New ArgumentException("pobjObjectInCache is nothing")
			End If

			Dim objRelationships As IRelDictionary = Nothing
			Dim eRelationshipSource As ExpandRelationSource = ExpandRelationSource.Client

			If pstrEdgeDefUID.Contains("->") Then
				objRelationships = OnRemoveRelationshipWithEdgeDefUIDContainsArrow(pobjObjectInCache, pstrEdgeDefUID)
			Else
				If pstrEdgeDefUID.StartsWith("+") Then
					Dim strColumnSetRelName As String = pstrEdgeDefUID.Substring(1)
					objRelationships = pobjObjectInCache.GetEnd1Relationships.GetRels(strColumnSetRelName, eRelationshipSource)
				ElseIf pstrEdgeDefUID.StartsWith("-") Then
					Dim strColumnSetRelName As String = pstrEdgeDefUID.Substring(1)
					objRelationships = pobjObjectInCache.GetEnd2Relationships.GetRels(strColumnSetRelName, eRelationshipSource)
				Else
					If pstrEdgeDefUID.ToUpper.StartsWith("END1") OrElse pstrEdgeDefUID.ToUpper.StartsWith("END2") Then
						Return Nothing
					Else
						objRelationships = pobjObjectInCache.GetEnd1Relationships.GetRels(pstrEdgeDefUID, eRelationshipSource)
					End If
					If objRelationships Is Nothing OrElse objRelationships.Count = 0 Then
						objRelationships = RemoveEdgeByManuallyExpandEdgeDef(pobjObjectInCache, pstrEdgeDefUID)
					End If
				End If
			End If
			Return objRelationships
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Called to determine the relationships
		''' </summary>
		''' <returns>The list of the EdgeDefUID </returns>
		''' <remarks>Used in conjunction with relationship related calls.
		''' The column set is looked up by ColumnSetUID first.</remarks>
		''' <exception cref="SPFException">If both defaultSPFColumn and NamedSPFColumnSet are null</exception>
		''' -----------------------------------------------------------------------------
		Private Function GetSPFCIEdgeDefUIDs() As List(Of String)
			Dim lstSPFCIEdgeDefUIDs As New List(Of String)
			Dim objNamedSPFColumnSet As ISPFColumnSet = Nothing
			Dim nodStructure As XmlNode = Me.Response.SelectSingleNode("/Reply/Container/Structure")
			If nodStructure IsNot Nothing Then	   'The rel caching in OLEDB is limited to the first level expand done by server.
				Dim objColumnSet As ISPFColumnSet = Nothing
				Dim nodCSRoot As XmlElement = CType(nodStructure, XmlElement)
				Dim strColumnSetUID As String = String.Empty
				If nodCSRoot.HasAttribute("ColumnSetUID") Then
					strColumnSetUID = nodCSRoot.GetAttribute("ColumnSetUID")
					If Not String.IsNullOrEmpty(strColumnSetUID) Then
						If Session.ColumnHeaderCollectionGroup.[Item](strColumnSetUID) IsNot Nothing Then
							objColumnSet = Session.ColumnHeaderCollectionGroup.[Item](strColumnSetUID)
						End If
					End If
				End If
				If objColumnSet Is Nothing Then
					Dim strColumnSetName As String = String.Empty
					If nodCSRoot.HasAttribute("ColumnSetName") Then
						strColumnSetName = nodCSRoot.GetAttribute("ColumnSetName")
						If Not String.IsNullOrEmpty(strColumnSetName) Then
							If Session.ColumnHeaderCollectionGroup.Item(strColumnSetName) IsNot Nothing Then
								objColumnSet = Session.ColumnHeaderCollectionGroup.[Item](strColumnSetName)
							End If
						End If
					End If
				End If
				If objColumnSet Is Nothing Then
					If Session.ColumnHeaderCollectionGroup.[Default] IsNot Nothing Then
						objColumnSet = Session.ColumnHeaderCollectionGroup.[Default]
					Else
						Throw New SPFException(6398, strColumnSetUID)
					End If
				End If
				objNamedSPFColumnSet = objColumnSet
			End If

			' what we are going to return here
			If objNamedSPFColumnSet IsNot Nothing Then

				Dim objColumnItems As ISPFColumnItemDictionary = objNamedSPFColumnSet.GetColumnItems()
				Dim objColumnSetColumn As IObjectEnumerator = objColumnItems.GetEnumerator
				While objColumnSetColumn.MoveNext
					Dim objSPFColumnItem As Schema.Interface.ISPFColumnItem = objColumnSetColumn.Value.Interfaces("ISPFColumnItem")
					If Not String.IsNullOrEmpty(objSPFColumnItem.SPFCIEdgeDefUID) AndAlso Not lstSPFCIEdgeDefUIDs.Contains(objSPFColumnItem.SPFCIEdgeDefUID) Then
						lstSPFCIEdgeDefUIDs.Add(objSPFColumnItem.SPFCIEdgeDefUID)
					End If
				End While
			End If
			Return lstSPFCIEdgeDefUIDs

		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Used to check for the direction of relationship and if the relationship
		''' structure is as defined in the order of End objects. 
		''' </summary>
		''' <param name="pobjObjectInCache">Contains the object</param>
		''' <param name="pstrEdgeDefUID">Represents the EdgeDefUID</param>
		''' <returns>Returns the relationship object containing rel dictionary</returns>
		''' <remarks>Common procedure used for manipulating end objects during relationship handling.</remarks>
		''' <exception cref="System.ArgumentException">If rel buffer does not contain parts denoted 
		''' by the relationship event </exception>
		''' -----------------------------------------------------------------------------
		Private Function OnRemoveRelationshipWithEdgeDefUIDContainsArrow(ByVal pobjObjectInCache As Schema.Interface.IObject, ByVal pstrEdgeDefUID As String) As IRelDictionary
			If String.IsNullOrEmpty(pstrEdgeDefUID) Then
				Throw New ArgumentException("pstrpstrEdgeDefUIDOBID is nothing")
			End If

			If pobjObjectInCache Is Nothing Then
				Throw New ArgumentException("pobjObjectInCache is nothing")
			End If

			Dim objRelationships As IRelDictionary = Nothing

			Dim eRelationshipSource As ExpandRelationSource = ExpandRelationSource.Client
			'Split into two edgapath
			Dim arrEdgePath() As String = pstrEdgeDefUID.Split(New String() {"->"}, StringSplitOptions.None)
			'first end edge def path
			Dim strFrom As String = arrEdgePath(0)
			' to end edge  def path
			Dim arr() As String = arrEdgePath(1).Split(".")
			Dim strRelDef As String = ""

			Dim objRel As Schema.Interface.IRel = Nothing
			Dim strEndUIDOnTheRelDef = String.Empty
			Dim objComplexObjects As IObjectDictionary

			Dim objObject As Schema.Interface.IObject = pobjObjectInCache
			strRelDef = strFrom.Substring(0, strFrom.LastIndexOf("_"))
			If strFrom.EndsWith("_12") Then
				objRelationships = objObject.GetEnd1Relationships.GetRels(strRelDef, eRelationshipSource)
			ElseIf strFrom.EndsWith("_21") Then
				objRelationships = objObject.GetEnd2Relationships.GetRels(strRelDef, eRelationshipSource)
			End If
			If objRelationships Is Nothing OrElse objRelationships.Count = 0 Then
				objComplexObjects = objObject.GetComplexObjects

				If (objComplexObjects IsNot Nothing) AndAlso (objComplexObjects.Count > 0) Then
					'Rel Object for Multi level Property 
					objRel = Session.GetRelationshipDefinition(strRelDef).IObject.Interfaces("IRel")
					If strFrom.EndsWith("_12") Then
						strEndUIDOnTheRelDef = objRel.UID1
					ElseIf strFrom.EndsWith("_21") Then
						strEndUIDOnTheRelDef = objRel.UID2
					End If
					Dim objComplexObject As IObject
					For Each objComplexObject In objComplexObjects
						If objComplexObject.Interfaces.Contains(strEndUIDOnTheRelDef) Then
							objObject = objComplexObject
							Exit For
						End If
					Next

					If strFrom.EndsWith("_12") Then
						objRelationships = objObject.GetEnd1Relationships.GetRels(strRelDef, eRelationshipSource)
					ElseIf strFrom.EndsWith("_21") Then
						objRelationships = objObject.GetEnd2Relationships.GetRels(strRelDef, eRelationshipSource)
					End If
				Else
					Return Nothing
				End If
			End If
			Return objRelationships
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Procedure used to remove the Edges using terminated rels
		''' </summary>
		''' <param name="pstrEdgeDefUID">Represents the EdgeDefUID</param>
		''' <param name="pobjStartingObject">Contains the Object whose relationships needs to be
		''' expanded</param>
		''' <returns>Returns a rel object structure</returns>
		''' <exception cref="ArgumentException">If edgeDefUID is null or empty </exception>
		''' <exception cref="ArgumentException">If ObjectInCache is nothing</exception>
		''' -----------------------------------------------------------------------------
		Private Function RemoveEdgeByManuallyExpandEdgeDef(ByVal pobjStartingObject As Schema.Interface.IObject, ByVal pstrEdgeDefUID As String) As  _
			IRelDictionary
			If String.IsNullOrEmpty(pstrEdgeDefUID) Then
				Throw New ArgumentException("pstrpstrEdgeDefUIDOBID is nothing")
			End If
			If pobjStartingObject Is Nothing Then
				Throw New ArgumentException("pobjObjectpobjStartingObjectInCache is nothing")
			End If
			Dim objRelationships As IRelDictionary = Nothing
			If String.IsNullOrEmpty(pstrEdgeDefUID) Then
				Throw New ArgumentException(pstrEdgeDefUID)
			End If
			If Not pstrEdgeDefUID.StartsWith("EDG_") Then
				Return objRelationships
			End If
			Dim objClientEdgeDefObjInCache As Schema.Interface.IObject = Nothing
			If Session.ClientSchema.Container.Contains(pstrEdgeDefUID) Then
				objClientEdgeDefObjInCache = Session.ClientSchema.Container(pstrEdgeDefUID)
			Else
				Dim objContainer As IObjectDictionary = Session.GetObjectsByUID(pstrEdgeDefUID)
				If objContainer.Count > 0 Then
					objClientEdgeDefObjInCache = objContainer.Item(0)
					Session.ClientSchema.Container.Add(objClientEdgeDefObjInCache)
				End If
			End If

			If objClientEdgeDefObjInCache IsNot Nothing Then

				Dim objEdgeDefInterface As Schema.Interface.IEdgeDef = objClientEdgeDefObjInCache.Interfaces("IEdgeDef")
				Dim strEdgeDefUID As String = objEdgeDefInterface.PathDefn
				Dim arrEdgePathSegments() As String = strEdgeDefUID.Split(",")
				objRelationships = OnManuallyExpandEdgeDef(pobjStartingObject, arrEdgePathSegments, 0)
			End If

			Return objRelationships
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' To expand the column relationship we need to use the ON method and we need pans where 
		''' we need to loop and see whether edge def uid has dot In the condition the loop exits.
		''' </summary>
		''' <param name="pobjStartingObject">Represents the rel object </param>
		''' <param name="parrEdgePathSegments">Array containing the edge definitions</param>
		''' <param name="pintEdgeDefSegmentPointer">Represents the path Segment Pointer</param>
		''' <returns>Return all related objects to Rel Dictionary.</returns>
		''' <exception cref="ArgumentException">If parrEdgePathSegments is null </exception>
		''' <exception cref="ArgumentException">If pobjStartingObject is null </exception>
		''' -----------------------------------------------------------------------------
		Private Function OnManuallyExpandEdgeDef(ByVal pobjStartingObject As Schema.Interface.IObject, ByVal parrEdgePathSegments() As String, ByVal pintEdgeDefSegmentPointer As Integer) As IRelDictionary

			If parrEdgePathSegments Is Nothing Then
				Throw New ArgumentException("parrEdgePathSegments is nothing")
			End If

			If pobjStartingObject Is Nothing Then
				Throw New ArgumentException("pobjObjectpobjStartingObjectInCache is nothing")
			End If

			Dim objRels As IRelDictionary = Nothing
			'pseudo code is 
			'if we are passed an open segment edgedef that we have not called EXPAND on
			'and edgedefobj does not exist
			'and object has been newed up already
			'then call expand client side


			' if we reached the end
			If pintEdgeDefSegmentPointer = parrEdgePathSegments.Length Then
				Return Nothing
			End If

			Dim strEdgePathSegment As String = Nothing

			strEdgePathSegment = parrEdgePathSegments(pintEdgeDefSegmentPointer)
			If String.IsNullOrEmpty(strEdgePathSegment) Then
				Return Nothing
			End If
			Dim eRelDirection As ExpandRelationDirection = ExpandRelationDirection.UID1To2

			If strEdgePathSegment.StartsWith("-") Then
				eRelDirection = ExpandRelationDirection.UID2To1
			Else
				eRelDirection = ExpandRelationDirection.UID1To2
			End If
			If strEdgePathSegment.StartsWith("+") OrElse strEdgePathSegment.StartsWith("-") Then
				strEdgePathSegment = strEdgePathSegment.Substring(1)
			End If
			If eRelDirection = ExpandRelationDirection.UID1To2 Then
				objRels = pobjStartingObject.GetEnd1Relationships.GetRels(strEdgePathSegment, ExpandRelationSource.Client)
			Else
				objRels = pobjStartingObject.GetEnd2Relationships.GetRels(strEdgePathSegment, ExpandRelationSource.Client)
			End If
			Dim objRelDictionary As List(Of Schema.Interface.IRel)
			If objRels IsNot Nothing AndAlso objRels.Count > 0 Then
				Dim objRel As Schema.Interface.IRel
				objRelDictionary = New List(Of Schema.Interface.IRel)
				Dim objObjectEnumerator As IObjectEnumerator = CType(objRels, IObjectDictionary).GetEnumerator
				While objObjectEnumerator.MoveNext
					objRel = objObjectEnumerator.Value.Interfaces("IRel")
					objRelDictionary.Add(objRel)
				End While
				For Each objRel In objRelDictionary
					Dim objStartingObject As Schema.Interface.IObject = Nothing
					If eRelDirection = ExpandRelationDirection.UID1To2 Then
						objStartingObject = objRel.GetEnd2
					Else
						objStartingObject = objRel.GetEnd1
					End If
					If objStartingObject Is Nothing Then Continue For

					Dim objRelDict As IRelDictionary = OnManuallyExpandEdgeDef(objStartingObject, parrEdgePathSegments, pintEdgeDefSegmentPointer + 1)
					If objRelDict IsNot Nothing AndAlso objRelDict.Count > 0 Then
						objRels.AddRangeUniquely(objRelDict)
					End If
				Next
			End If
			Return objRels
		End Function

	End Class

End Namespace
