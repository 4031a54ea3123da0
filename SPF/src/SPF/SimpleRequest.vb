' Builds an XML request document with a Query root, a Method element and a SessionInfo block, and
' sends it to a web service through SimpleRequestProtocol. Typed properties read and write nodes
' of that block by XPath. Each constructor runs initialise first, which stores the URL and creates
' the Query skeleton. It then attaches a SessionInfo node, either built by GetSessionNode from
' defaults or copied from a caller's node. Execute sends the Query element and keeps the reply in
' Response, while ExecuteAsync sends it on a delegate thread and reports failures only to tracing.
Imports System.Xml

Namespace SPF

    Public Class SimpleRequest

        ''' <summary>
        ''' Service address given to the new SimpleRequestProtocol that Execute and each
        ''' ExecuteAsync call create.
        ''' </summary>
        Private mstrURL As String
        ''' <summary>
        ''' Backing field for Request. Every constructor creates it through initialise, so the
        ''' accessors below that use the field directly find it populated.
        ''' </summary>
        Private mobjRequest As XmlDocument
        ''' <summary>
        ''' Stays Nothing until Execute completes.
        ''' </summary>
        Private mobjResponse As XmlDocument
        ''' <summary>
        ''' Read by GetSessionNode to fill SessionInfo/SessionID, so it has to be assigned before
        ''' that method runs.
        ''' </summary>
        Private mstrSessionID As String = String.Empty

        ''' <summary>
        ''' Chains to the three-argument constructor with an empty session ID and an empty caller
        ''' name.
        ''' </summary>
        Public Sub New(ByVal pstrWebServiceURL As String)
            Me.New(pstrWebServiceURL, String.Empty, String.Empty)
        End Sub

        Public Sub New(ByVal pstrWebServiceURL As String, ByVal pstrSessionID As String)
            Me.New(pstrWebServiceURL, pstrSessionID, String.Empty)
        End Sub

        Public Sub New(ByVal pstrWebServiceURL As String, ByVal pstrSessionID As String, ByVal pstrCalledFrom As String)
            Dim lobjQuery As XmlElement = initialise(pstrWebServiceURL, pstrCalledFrom)
            ' Assigned before GetSessionNode because that method copies this field into the
            ' SessionID element.
            mstrSessionID = pstrSessionID
            Dim lnodSession As XmlNode = GetSessionNode(lobjQuery.OwnerDocument, pstrCalledFrom)
            ' GetSessionNode already creates its elements in Request, but ImportNode with deep set
            ' to True still appends a full copy of the subtree under Query, after NewFormat and
            ' Method.
            lobjQuery.AppendChild(Request.ImportNode(lnodSession, True))
        End Sub

        ''' <summary>
        ''' Uses the caller's SessionInfo node instead of building one, deep-copying it into
        ''' Request. The properties below expect it to have the same child names GetSessionNode
        ''' produces; otherwise their SelectSingleNode calls return Nothing and the accessors throw
        ''' NullReferenceException.
        ''' </summary>
        Public Sub New(ByVal pstrWebServiceURL As String, ByVal pnodSessionInfo As XmlNode)
            If pnodSessionInfo Is Nothing Then Throw New ArgumentNullException("session id node can not be null")
            Dim lobjQuery As XmlElement = initialise(pstrWebServiceURL, String.Empty)
            lobjQuery.AppendChild(Request.ImportNode(pnodSessionInfo, True))
        End Sub

        ''' <summary>
        ''' Must run only once per instance, because a second call would try to append another Query
        ''' root and XmlDocument allows only one document element.
        ''' </summary>
        Private Function initialise(ByVal pstrWebServiceURL As String, ByVal pstrCalledFrom As String) As XmlElement
            mstrURL = pstrWebServiceURL
            Dim lobjQuery As XmlElement = DirectCast(Request.AppendChild(Request.CreateElement("Query")), XmlElement)
            lobjQuery.AppendChild(Request.CreateElement("NewFormat")).InnerText = "True"
            ' Method starts empty and is filled by ServerAPI.
            lobjQuery.AppendChild(Request.CreateElement("Method"))
            Return lobjQuery
        End Function

        Public ReadOnly Property Request As XmlDocument
            Get
                If mobjRequest Is Nothing Then mobjRequest = New XmlDocument
                Return mobjRequest
            End Get
        End Property

        Public ReadOnly Property Response As XmlDocument
            Get
                Return mobjResponse
            End Get
        End Property

        Public Property UserName As String
            Get
                ' Throws NullReferenceException when the addressed node is absent, for example
                ' when a SessionInfo passed to the XmlNode constructor has no UserName child.
                Return mobjRequest.SelectSingleNode("/Query/SessionInfo/UserName").InnerText
            End Get
            Set(ByVal value As String)
                mobjRequest.SelectSingleNode("/Query/SessionInfo/UserName").InnerText = value
            End Set
        End Property

        Public Property ServerAPI As String
            Get
                Return mobjRequest.SelectSingleNode("/Query/Method").InnerText
            End Get
            Set(ByVal value As String)
                ' Writes the name to both Query/Method and SessionInfo/OrigMethodName, so the two
                ' match after every set; the getter reads only Method.
                mobjRequest.SelectSingleNode("/Query/Method").InnerText = value
                mobjRequest.SelectSingleNode("/Query/SessionInfo/OrigMethodName").InnerText = value
            End Set
        End Property

        Public Property SessionID As String
            Get
                Return mobjRequest.SelectSingleNode("/Query/SessionInfo/SessionID").InnerText
            End Get
            Set(ByVal value As String)
                mobjRequest.SelectSingleNode("/Query/SessionInfo/SessionID").InnerText = value
            End Set
        End Property

        Public Property IncludeHigherConfig As Boolean
            Get
                ' Case-insensitive test: "true", "True" and "TRUE" all give True, and any other
                ' text, including empty, gives False. GetSessionNode starts the attribute at True.
                Return mobjRequest.SelectSingleNode("/Query/SessionInfo/ConfigurationQuery/@IncludeHigherConfiguration").Value.ToUpper = "TRUE"
            End Get
            Set(ByVal value As Boolean)
                Dim lstrValue As String
                ' Writes exactly True or False, which the getter's upper-case comparison
                ' recognises.
                If value Then lstrValue = "True" Else lstrValue = "False"
                mobjRequest.SelectSingleNode("/Query/SessionInfo/ConfigurationQuery/@IncludeHigherConfiguration").Value = lstrValue
            End Set
        End Property

        Public Property IgnoreConfig As Boolean
            Get
                ' Same case-insensitive test on element text; GetSessionNode starts it at True, so
                ' configuration is ignored by default.
                Return mobjRequest.SelectSingleNode("/Query/SessionInfo/IgnoreConfig").InnerText.ToUpper = "TRUE"
            End Get
            Set(ByVal value As Boolean)
                Dim lstrValue As String
                If value Then lstrValue = "True" Else lstrValue = "False"
                mobjRequest.SelectSingleNode("/Query/SessionInfo/IgnoreConfig").InnerText = lstrValue
            End Set
        End Property

        Public Property EffectivityDate As SPFDate
            Get
                Dim lobjDate As SPFDate
                ' Returns a date only when ApplyEffectivity reads true and CurEffectivityDate
                ' parses through SPFDate.CreateServer. A parse failure is swallowed and reported
                ' as Nothing, the same as effectivity being off.
                If mobjRequest.SelectSingleNode("/Query/SessionInfo/ApplyEffectivity").InnerText.ToUpper = "TRUE" Then
                    Try
                        lobjDate = SPFDate.CreateServer(mobjRequest.SelectSingleNode("/Query/SessionInfo/CurEffectivityDate").InnerText)
                    Catch ex As Exception
                        lobjDate = Nothing
                    End Try
                Else
                    lobjDate = Nothing
                End If
                Return lobjDate
            End Get
            Set(ByVal value As SPFDate)
                ' Nothing switches effectivity off and empties the date, while a value switches it
                ' on and stores the server-format string, keeping both elements consistent for the
                ' getter.
                If value Is Nothing Then
                    mobjRequest.SelectSingleNode("/Query/SessionInfo/ApplyEffectivity").InnerText = "False"
                    mobjRequest.SelectSingleNode("/Query/SessionInfo/CurEffectivityDate").InnerText = ""
                Else
                    mobjRequest.SelectSingleNode("/Query/SessionInfo/ApplyEffectivity").InnerText = "True"
                    mobjRequest.SelectSingleNode("/Query/SessionInfo/CurEffectivityDate").InnerText = value.ToServerString()
                End If
            End Set
        End Property

        Public Property CreateConfig As String
            Get
                Dim lstrConfig As String = ""
                ' Joins the UID of each Level in document order with ", ", so levels A and B give
                ' "A, B" and no levels give an empty string.
                For Each lobjLevel As XmlElement In mobjRequest.SelectNodes("/Query/SessionInfo/ConfigurationCreate/Level")
                    If lstrConfig = "" Then
                        lstrConfig = lobjLevel.GetAttribute("UID")
                    Else
                        lstrConfig = lstrConfig & ", " & lobjLevel.GetAttribute("UID")
                    End If
                Next
                Return lstrConfig
            End Get
            Set(ByVal value As String)
                ' Replaces rather than merges: all children are cleared, then the text is split on
                ' commas and trimmed, with blanks skipped. Setting " A, ,B " adds Level UID="A"
                ' and Level UID="B", and the getter then returns "A, B".
                ClearCreateConfigLevels()
                For Each lstrUID As String In value.Split(","c)
                    lstrUID = lstrUID.Trim
                    If lstrUID <> "" Then AddCreateConfigLevel(lstrUID)
                Next
            End Set
        End Property

        Public Property QueryConfig As String
            Get
                Dim lstrConfig As String = ""
                For Each lobjLevel As XmlElement In mobjRequest.SelectNodes("/Query/SessionInfo/ConfigurationQuery/Level")
                    If lstrConfig = "" Then
                        lstrConfig = lobjLevel.GetAttribute("UID")
                    Else
                        lstrConfig = lstrConfig & ", " & lobjLevel.GetAttribute("UID")
                    End If
                Next
                Return lstrConfig
            End Get
            Set(ByVal value As String)
                ' Works like CreateConfig but on ConfigurationQuery. Its
                ' IncludeHigherConfiguration attribute survives clearing because only child nodes
                ' are removed.
                ClearQueryConfigLevels()
                For Each lstrUID As String In value.Split(","c)
                    lstrUID = lstrUID.Trim
                    If lstrUID <> "" Then AddQueryConfigLevel(lstrUID)
                Next
            End Set
        End Property

        Public Property Roles As String
            Get
                Dim lstrRoles As String = ""
                ' Roles are stored as Object elements with a UID attribute under Roles and are
                ' joined in the same comma-separated format.
                For Each lobjRole As XmlElement In mobjRequest.SelectNodes("/Query/SessionInfo/Roles/Object")
                    If lstrRoles = "" Then
                        lstrRoles = lobjRole.GetAttribute("UID")
                    Else
                        lstrRoles = lstrRoles & ", " & lobjRole.GetAttribute("UID")
                    End If
                Next
                Return lstrRoles
            End Get
            Set(ByVal value As String)
                ClearRoles()
                ' Duplicates are not filtered, so "R1, R1" adds two Object elements.
                For Each lstrUID As String In value.Split(","c)
                    lstrUID = lstrUID.Trim
                    If lstrUID <> "" Then AddRole(lstrUID)
                Next
            End Set
        End Property

        Public Sub AddCreateConfigLevel(ByVal pstrUID As String)
            ' Appends without checking for an existing UID and requires the ConfigurationCreate
            ' element to exist.
            Dim lnodConfig As XmlNode = mobjRequest.SelectSingleNode("/Query/SessionInfo/ConfigurationCreate")
            Dim lobjLevel As XmlElement = DirectCast(lnodConfig.AppendChild(lnodConfig.OwnerDocument.CreateElement("Level")), XmlElement)
            lobjLevel.SetAttribute("UID", pstrUID)
        End Sub

        Public Sub AddQueryConfigLevel(ByVal pstrUID As String)
            Dim lnodConfig As XmlNode = mobjRequest.SelectSingleNode("/Query/SessionInfo/ConfigurationQuery")
            Dim lobjLevel As XmlElement = DirectCast(lnodConfig.AppendChild(lnodConfig.OwnerDocument.CreateElement("Level")), XmlElement)
            lobjLevel.SetAttribute("UID", pstrUID)
        End Sub

        Public Sub AddRole(ByVal pstrUID As String)
            Dim lobjRole As XmlElement
            Dim lnodRoles As XmlNode = mobjRequest.SelectSingleNode("/Query/SessionInfo/Roles")
            lobjRole = DirectCast(lnodRoles.AppendChild(lnodRoles.OwnerDocument.CreateElement("Object")), XmlElement)
            lobjRole.SetAttribute("UID", pstrUID)
        End Sub

        Public Sub ClearCreateConfigLevels()
            Dim lobjConfig As XmlElement = DirectCast(mobjRequest.SelectSingleNode("/Query/SessionInfo/ConfigurationCreate"), XmlElement)
            ' Removes every child node, not only Level elements, by taking FirstChild until none
            ' is left.
            While lobjConfig.FirstChild IsNot Nothing
                lobjConfig.RemoveChild(lobjConfig.FirstChild)
            End While
        End Sub

        Public Sub ClearQueryConfigLevels()
            Dim lobjConfig As XmlElement = DirectCast(mobjRequest.SelectSingleNode("/Query/SessionInfo/ConfigurationQuery"), XmlElement)
            While lobjConfig.FirstChild IsNot Nothing
                lobjConfig.RemoveChild(lobjConfig.FirstChild)
            End While
        End Sub

        Public Sub ClearRoles()
            Dim lnodRoles As XmlNode = mobjRequest.SelectSingleNode("/Query/SessionInfo/Roles")
            While lnodRoles.FirstChild IsNot Nothing
                lnodRoles.RemoveChild(lnodRoles.FirstChild)
            End While
        End Sub

        ''' <summary>
        ''' Builds the default SessionInfo: effectivity off, configuration ignored, higher
        ''' configuration included, empty configuration and role lists, the current culture and
        ''' machine name, and CMaxSQLLimit set to 200. Some children are created from Request rather
        ''' than pobjDocument, and the constructor passes Request's own document, so all of them
        ''' belong to one document.
        ''' </summary>
        Private Function GetSessionNode(ByVal pobjDocument As XmlDocument, ByVal pstrCalledFrom As String) As XmlNode
            Dim lobjConfigQuery As XmlElement
            Dim lnodSession As XmlNode = pobjDocument.CreateElement("SessionInfo")
            lnodSession.AppendChild(pobjDocument.CreateElement("SessionID")).InnerText = mstrSessionID
            lnodSession.AppendChild(pobjDocument.CreateElement("ApplyEffectivity")).InnerText = "False"
            lnodSession.AppendChild(pobjDocument.CreateElement("CurEffectivityDate"))
            lnodSession.AppendChild(pobjDocument.CreateElement("EffectivityDate"))
            lnodSession.AppendChild(pobjDocument.CreateElement("ChgOBID")).InnerText = ""
            lnodSession.AppendChild(pobjDocument.CreateElement("UseCreateConfigForQuery")).InnerText = "False"
            lnodSession.AppendChild(pobjDocument.CreateElement("IgnoreConfig")).InnerText = "True"
            lobjConfigQuery = DirectCast(lnodSession.AppendChild(pobjDocument.CreateElement("ConfigurationQuery")), XmlElement)
            lobjConfigQuery.SetAttribute("IncludeHigherConfiguration", "True")
            lnodSession.AppendChild(pobjDocument.CreateElement("ConfigurationCreate"))
            lnodSession.AppendChild(pobjDocument.CreateElement("Roles"))
            ' Culture name such as "en-US", or an empty string under the invariant culture.
            lnodSession.AppendChild(pobjDocument.CreateElement("ClientLocale")).InnerText = System.Globalization.CultureInfo.CurrentCulture.Name
            lnodSession.AppendChild(pobjDocument.CreateElement("ClientMachineName")).InnerText = Environment.MachineName
            lnodSession.AppendChild(Request.CreateElement("OrigMethodName"))
            ' Empty when built through the one- or two-argument constructors.
            lnodSession.AppendChild(Request.CreateElement("CalledFrom")).InnerText = pstrCalledFrom
            lnodSession.AppendChild(Request.CreateElement("UserName")).InnerText = ""
            lnodSession.AppendChild(Request.CreateElement("CMaxSQLLimit")).InnerText = "200"
            lnodSession.AppendChild(Request.CreateElement("CalledFromDialog")).InnerText = ""
            Return lnodSession
        End Function

        Public Sub AddQueryElement(ByVal pstrXMLName As String, ByVal pstrValue As String)
            ' Appends after SessionInfo and anything added earlier, so elements appear in call
            ' order; a Nothing value produces an empty element.
            Dim lnodElement As XmlNode = Request.SelectSingleNode("/Query").AppendChild(Request.CreateElement(pstrXMLName))
            If pstrValue IsNot Nothing Then
                lnodElement.InnerText = pstrValue
            Else
                lnodElement.InnerText = ""
            End If
        End Sub

        Public Sub AddQueryElement(ByVal pnodXMLNode As XmlNode)
            ' A node already owned by Request is moved from its current parent by AppendChild,
            ' while a node from another document is deep-copied and the original is left
            ' untouched.
            If pnodXMLNode.OwnerDocument Is Request Then
                Request.SelectSingleNode("/Query").AppendChild(pnodXMLNode)
            Else
                Request.SelectSingleNode("/Query").AppendChild(Request.ImportNode(pnodXMLNode, True))
            End If
        End Sub

        Public Sub Execute()
            Dim lobjResponse As XmlElement
            ' A new protocol object is created for each call, so its cookie container starts empty
            ' each time.
            Dim lobjProtocol As New SimpleRequestProtocol(mstrURL)
            ' Request.FirstChild is the Query element because initialise appended it as the first
            ' child of a fresh document.
            lobjResponse = DirectCast(lobjProtocol.ProcessRequest(Request.FirstChild), XmlElement)
            ' Response becomes the document that owns the returned element, and the element is
            ' appended to it so it sits under that document.
            mobjResponse = lobjResponse.OwnerDocument
            mobjResponse.AppendChild(lobjResponse)
        End Sub

        Public Sub ExecuteAsync()
            ' Default path: an empty payload, plus DoExecuteAsyncComplete as the callback, which
            ' only ends the call and traces any exception.
            Dim lobjPayload As New DoExecuteAsyncDelegateWithPayload
            ExecuteAsync(New AsyncCallback(AddressOf DoExecuteAsyncComplete), lobjPayload)
        End Sub

        Public Sub ExecuteAsync(ByVal pobjCompletionCallback As AsyncCallback, ByVal pobjPayloadDelegate As DoExecuteAsyncDelegateWithPayload)
            Dim lobjDelegate As DoExecuteAsyncDelegate
            Dim lobjProtocol As New SimpleRequestProtocol(mstrURL)
            lobjDelegate = New DoExecuteAsyncDelegate(AddressOf DoExecuteAsync)
            ' Storing the delegate in the payload lets the callback reach it through AsyncState
            ' and call EndInvoke; the payload passed in must therefore not be Nothing.
            pobjPayloadDelegate.DoExecuteAsyncDelegate = lobjDelegate
            lobjDelegate.BeginInvoke(lobjProtocol, pobjCompletionCallback, pobjPayloadDelegate)
        End Sub

        Private Sub DoExecuteAsync(ByVal sender As Object)
            ' The reply from ProcessRequest is not kept, so the asynchronous path leaves Response
            ' unchanged.
            DirectCast(sender, SimpleRequestProtocol).ProcessRequest(Request.FirstChild)
        End Sub

        Private Sub DoExecuteAsyncComplete(ByVal pobjResult As IAsyncResult)
            Try
                Dim lobjPayload As DoExecuteAsyncDelegateWithPayload = DirectCast(pobjResult.AsyncState, DoExecuteAsyncDelegateWithPayload)
                ' EndInvoke rethrows any exception raised by DoExecuteAsync, such as
                ' SPFServerException, and it is then traced here instead of reaching the caller.
                lobjPayload.DoExecuteAsyncDelegate.EndInvoke(pobjResult)
            Catch ex As Exception
                SPF.Diagnostics.Tracing.Error(SPF.Diagnostics.TracingTypes.Loader, ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Signature of DoExecuteAsync; sender carries the SimpleRequestProtocol instance.
        ''' </summary>
        Public Delegate Sub DoExecuteAsyncDelegate(ByVal sender As Object)

    End Class

End Namespace
