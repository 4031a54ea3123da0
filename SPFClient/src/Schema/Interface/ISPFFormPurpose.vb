Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Constants
Imports SPF.Client.Administration
Imports SPF.Client.Forms
Imports System.Xml
Imports SPF.Client.Schema.Classes

Namespace Schema.Interface
    ''' <summary>
    ''' Interface over a form purpose object. Each form request sends this object's name as
    ''' "Purpose", so the server picks the form by purpose.
    ''' </summary>
    Public Class ISPFFormPurpose
        Inherits InterfaceBase

        ''' <summary>
        ''' Creates a new ISPFFormPurpose interface
        ''' </summary>
        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFFormPurpose", pobjParent)
        End Sub

        ''' <summary>
        ''' Runs the base parameterless constructor implicitly; no interface name or parent is
        ''' passed.
        ''' </summary>
        Public Sub New()
        End Sub
        Protected Overrides Sub OnInitialiseProperties()        
            ' SPFFormPurposeMode is registered as an enum-scoped property. SPFFormPurposeMode
            ' below reads it back as a string.
            Properties.Add("SPFFormPurposeMode", ScopedByTypes.Enum)            
        End Sub

        ''' <summary>
        ''' Returns the name of the element
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property Name() As String
            Get
                Return GetClass.IObject.Name
            End Get            
        End Property

        ''' <summary>
        ''' Returns the mode of the element
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property SPFFormPurposeMode() As SPFFormModes
            Get
                ' The stored value may carry a suffix after a colon. Only the text before the
                ' first ":" is matched, so "e1UPDATE:x" gives UPDATE.
                Dim lstrValue As String = Properties("SPFFormPurposeMode").ToString
                If lstrValue.Contains(":") Then lstrValue = lstrValue.Substring(0, lstrValue.IndexOf(":"c))
                Select Case lstrValue
                    Case "e1CREATE" : Return SPFFormModes.CREATE
                    Case "e1UPDATE" : Return SPFFormModes.UPDATE
                    Case "e1QUERY" : Return SPFFormModes.QUERY
                    Case "e1INFO" : Return SPFFormModes.INFO
                    Case "e1COPY" : Return SPFFormModes.COPY
                    Case "e1REVISE" : Return SPFFormModes.REVISE
                    ' Any unrecognised or empty value falls back to INFO rather than raising an
                    ' error.
                    Case Else
                        Return SPFFormModes.INFO
                End Select
            End Get
        End Property

        ''' <summary>
        '''  Method to return the form to display an object for the mentioned purpose.
        ''' </summary>
        ''' <param name="pobjIObject">The Object to be Created/Updated/Queried/Informed</param>
        ''' <param name="pobjMethod">Method to be used for GetFormByClassification - ISPFMethod object.</param>
        ''' <returns>Form Response Object. </returns>
        ''' <remarks></remarks>
        Public Function GetFormForObject(ByVal pobjIObject As IObject, ByVal pobjMethod As ISPFMethod) As FormResponseObj
            ' Sends no override classification and an empty override class def, so the request
            ' carries only the object, method and purpose.
            Return GetFormForObject(pobjIObject, Nothing, "", pobjMethod)
        End Function

        ''' <summary>
        '''  Method to return the form to display an object for the mentioned purpose.
        ''' </summary>
        ''' <param name="pobjIObject">The Object to be Created/Updated/Queried/Informed</param>
        ''' <param name="pobjOverrideClassification">Override Classification (Optional) - Can be used as the UpdateClassification for UPDATE SPFFormPurposeMode</param>
        ''' <param name="pobjMethod">Method to be used for GetFormByClassification - ISPFMethod object.</param>
        ''' <returns>Form Response Object. </returns>
        ''' <remarks></remarks>
        Public Function GetFormForObject(ByVal pobjIObject As IObject, ByVal pobjOverrideClassification As IObject, ByVal pstrOverrideClassDef As String, ByVal pobjMethod As ISPFMethod) As FormResponseObj
            ' The two four-argument overloads differ only in parameter order. Here the string is
            ' the override class def; in the next overload it is the rel def to the class def.
            Return InternalGetFormForObject(pobjIObject, pobjOverrideClassification, pstrOverrideClassDef, "", pobjMethod)
        End Function

        ''' <summary>
        '''  Method to return the form to display an object for the mentioned purpose. Used when the form is initiated from the perspective of the object end of the cq.
        ''' </summary>
        ''' <param name="pobjIObject">The Object to be Created/Updated/Queried/Informed</param>
        ''' <param name="pobjOverrideClassification">Override Classification (Optional) - Can be used as the UpdateClassification for UPDATE SPFFormPurposeMode</param>
        ''' <param name="pobjMethod">Method to be used for GetFormByClassification - ISPFMethod object.</param>
        ''' <returns>Form Response Object. </returns>
        ''' <remarks></remarks>
        Public Function GetFormForObject(ByVal pobjIObject As IObject, ByVal pstrRelDefToClassDef As String, ByVal pobjOverrideClassification As IObject, ByVal pobjMethod As ISPFMethod) As FormResponseObj
            ' The string goes in as the rel def to the class def, and the override class def is
            ' left empty. It only reaches the request when an override classification is given.
            Return InternalGetFormForObject(pobjIObject, pobjOverrideClassification, "", pstrRelDefToClassDef, pobjMethod)
        End Function

        ''' <summary>
        '''  Method to return the form to display an object for the mentioned purpose.
        ''' </summary>
        ''' <param name="pobjClassDef">Override Classification (Optional) - A classdef can be provided to get the forms for the mentioned classdef using the purpose</param>
        ''' <param name="pobjMethod">Method to be used for GetFormByClassification - ISPFMethod object.</param>
        ''' <returns>Form Response Object. </returns>
        ''' <remarks></remarks>
        Public Function GetFormByClassDef(ByVal pobjClassDef As IObject, ByVal pobjMethod As ISPFMethod) As FormResponseObj
            ' Sends no related rel def, no related object and no form UID.
            Return GetFormByClassDef(pobjClassDef, "", Nothing, pobjMethod)
        End Function

        ''' <summary>
        '''  Method to return the form to display an object for the mentioned purpose.
        ''' </summary>
        ''' <param name="pobjClassDef">Override Classification (Optional) - A classdef can be provided to get the forms for the mentioned classdef using the purpose</param>
        ''' <param name="pstrRelatedRelDef">Relationship of the form end classes to a dynamicly pre-populated object (Optional)</param>
        ''' <param name="pobjRelatedObj">Object to dynamicly pre-populate into the forms (Optional)</param>
        ''' <param name="pobjMethod">Method to be used for GetFormByClassification - ISPFMethod object.</param>
        ''' <returns>Form Response Object. </returns>
        ''' <remarks></remarks>
        Public Function GetFormByClassDef(ByVal pobjClassDef As IObject, ByVal pstrRelatedRelDef As String, ByVal pobjRelatedObj As IObject, ByVal pobjMethod As ISPFMethod) As FormResponseObj
            ' An empty form UID is passed; the full overload still sends it as an empty
            ' UseThisFormUID element.
            Return GetFormByClassDef(pobjClassDef, pstrRelatedRelDef, pobjRelatedObj, pobjMethod, "")
        End Function

        ''' <summary>
        '''  Method to return the form to display an object for the mentioned purpose.
        ''' </summary>
        ''' <param name="pobjClassDef">Override Classification (Optional) - A classdef can be provided to get the forms for the mentioned classdef using the purpose</param>
        ''' <param name="pstrRelatedRelDef">Relationship of the form end classes to a dynamicly pre-populated object (Optional)</param>
        ''' <param name="pobjRelatedObj">Object to dynamicly pre-populate into the forms (Optional)</param>
        ''' <param name="pobjMethod">Method to be used for GetFormByClassification - ISPFMethod object.</param>
        ''' <param name="pstrUseThisFormUID">Form UID - If pass the form UID then server will return this form with refreshed data </param>
        ''' <returns>Form Response Object. </returns>
        ''' <remarks></remarks>
        Public Function GetFormByClassDef(ByVal pobjClassDef As IObject, ByVal pstrRelatedRelDef As String, ByVal pobjRelatedObj As IObject, ByVal pobjMethod As ISPFMethod, ByVal pstrUseThisFormUID As String) As FormResponseObj
            ' Any saved query set by SetSavedQuery is used by this one call only. The Finally
            ' block clears it even when the request throws, so it never carries into a later
            ' request.
            Try
                Dim lclsRequest As ServerRequest

                lclsRequest = GetClass.SPFSession.CreateRequest("GetCQForm")

                With lclsRequest
                    ' pobjMethod is read without a Nothing check, so it is required here.
                    ' GetFormByClassification treats it as optional.
                    .AddQueryElement("MethodUID", pobjMethod.IObject.UID)
                    .AddQueryElement("Purpose", Name)
                    ' UseThisFormUID is always sent, even when empty.
                    .AddQueryElement("UseThisFormUID", pstrUseThisFormUID)
                    If Not (pobjClassDef Is Nothing) Then
                        .AddQueryElement("ClassDef", pobjClassDef.OBID)
                    End If

                    If Not (pobjRelatedObj Is Nothing) Then
                        .AddQueryElement("RelatedObj", pobjRelatedObj.OBID)
                    End If

                    ' The first character is dropped before sending, so callers pass the rel def
                    ' with one leading character, e.g. "XAbc" is sent as "Abc". A one-character
                    ' string sends an empty value.
                    If Not pstrRelatedRelDef = "" Then
                        .AddQueryElement("RelatedRelDef", pstrRelatedRelDef.Substring(1))
                    End If

                    ' A single saved query takes precedence over a container; only one of the two
                    ' is ever added.
                    If Not (mobjSavedQuery Is Nothing) Then
                        .AddQueryElement(mobjSavedQuery.IObject.GetObjectNode("SavedQuery"))
                    ElseIf Not (mobjSavedQueryContainer Is Nothing) Then
                        .AddQueryElement(mobjSavedQueryContainer.GetNode("SavedQueryContainer"))
                    End If

                    .Execute()

                    ' The response is wrapped before the Finally block clears the saved query
                    ' state.
                    Return New FormResponseObj(GetClass.SPFSession, .Response)

                End With
            Finally
                'To make sure saved query is null 
                mobjSavedQuery = Nothing
                mobjSavedQueryContainer = Nothing
            End Try

        End Function

        ''' <summary>
        '''  Method to return the form to display an object for the mentioned purpose.
        ''' </summary>
        ''' <param name="pobjClassification">Override Classification (Optional) - A classification can be provided to use it as the UpdateClassification for UPDATE SPFFormPurposeMode</param>
        ''' <param name="pstrRelDefToClassDef">Relationship from the object to its classdef, to be used for GetFormByClassification</param>
        ''' <param name="pobjMethod">Method to be used for GetFormByClassification - ISPFMethod object.</param>
        ''' <returns>Form Response Object. </returns>
        ''' <remarks></remarks>
        Public Function GetFormByClassification(ByVal pobjClassification As IObject, ByVal pstrRelDefToClassDef As String, ByVal pobjMethod As ISPFMethod) As FormResponseObj
            Return GetFormByClassification(pobjClassification, pstrRelDefToClassDef, "", Nothing, pobjMethod)
        End Function

        ''' <summary>
        '''  Method to return the form to display an object for the mentioned purpose.
        ''' </summary>
        ''' <param name="pobjClassification">Override Classification (Optional) - A classification can be provided to use it as the UpdateClassification for UPDATE SPFFormPurposeMode</param>
        ''' <param name="pstrRelDefToClassDef">Relationship from the object to its classdef, to be used for GetFormByClassification</param>
        ''' <param name="pstrRelatedRelDef">Relationship of the form end classes to a dynamicly pre-populated object (Optional)</param>
        ''' <param name="pobjRelatedObj">Object to dynamicly pre-populate into the forms (Optional)</param>
        ''' <param name="pobjMethod">Method to be used for GetFormByClassification - ISPFMethod object.</param>
        ''' <returns>Form Response Object. </returns>
        ''' <remarks></remarks>
        Public Function GetFormByClassification(ByVal pobjClassification As IObject, ByVal pstrRelDefToClassDef As String, ByVal pstrRelatedRelDef As String, ByVal pobjRelatedObj As IObject, ByVal pobjMethod As ISPFMethod) As FormResponseObj
            Return GetFormByClassification(pobjClassification, pstrRelDefToClassDef, pstrRelatedRelDef, pobjRelatedObj, pobjMethod, "")
        End Function

        ''' <summary>
        '''  Method to return the form to display an object for the mentioned purpose.
        ''' </summary>
        ''' <param name="pobjClassification">Override Classification (Optional) - A classification can be provided to use it as the UpdateClassification for UPDATE SPFFormPurposeMode</param>
        ''' <param name="pstrRelDefToClassDef">Relationship from the object to its classdef, to be used for GetFormByClassification</param>
        ''' <param name="pstrRelatedRelDef">Relationship of the form end classes to a dynamicly pre-populated object (Optional)</param>
        ''' <param name="pobjRelatedObj">Object to dynamicly pre-populate into the forms (Optional)</param>
        ''' <param name="pobjMethod">Method to be used for GetFormByClassification - ISPFMethod object.</param>
        ''' <param name="pstrUseThisFormUID">Form UID - If pass the form UID then server will return this form with refreshed data </param>
        ''' <returns>Form Response Object. </returns>
        ''' <remarks></remarks>
        Public Function GetFormByClassification(ByVal pobjClassification As IObject, ByVal pstrRelDefToClassDef As String, ByVal pstrRelatedRelDef As String, ByVal pobjRelatedObj As IObject, ByVal pobjMethod As ISPFMethod, ByVal pstrUseThisFormUID As String) As FormResponseObj
            ' Same one-shot saved query rule as GetFormByClassDef: the Finally block clears both
            ' fields whatever the outcome.
            Try
                Dim lclsRequest As ServerRequest

                lclsRequest = GetClass.SPFSession.CreateRequest("GetCQForm")

                With lclsRequest
                    .AddQueryElement("Purpose", Name)
                    .AddQueryElement("UseThisFormUID", pstrUseThisFormUID)
                    ' RelDefToClassDef is sent only together with a classification; without one it
                    ' is ignored, even if non-empty.
                    If Not (pobjClassification Is Nothing) Then
                        .AddQueryElement("Classification", pobjClassification.OBID)
                        .AddQueryElement("RelDefToClassDef", pstrRelDefToClassDef)
                    End If

                    ' Unlike GetFormByClassDef, the method is optional here and MethodUID is
                    ' simply omitted when it is Nothing.
                    If Not (pobjMethod Is Nothing) Then
                        .AddQueryElement("MethodUID", pobjMethod.IObject.UID)
                    End If

                    If Not (pobjRelatedObj Is Nothing) Then
                        .AddQueryElement("RelatedObj", pobjRelatedObj.OBID)
                    End If

                    ' Same first-character stripping as GetFormByClassDef: "XAbc" is sent as
                    ' "Abc".
                    If Not pstrRelatedRelDef = "" Then
                        .AddQueryElement("RelatedRelDef", pstrRelatedRelDef.Substring(1))
                    End If

                    If Not (mobjSavedQuery Is Nothing) Then
                        .AddQueryElement(mobjSavedQuery.IObject.GetObjectNode("SavedQuery"))
                    ElseIf Not (mobjSavedQueryContainer Is Nothing) Then
                        .AddQueryElement(mobjSavedQueryContainer.GetNode("SavedQueryContainer"))
                    End If

                    .Execute()

                    Return New FormResponseObj(GetClass.SPFSession, .Response)

                End With
            Finally
                'To make sure saved query is null 
                mobjSavedQuery = Nothing
                mobjSavedQueryContainer = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Sets the passed in saved query for which a form should be returned.
        ''' </summary>
        ''' <param name="pobjSavedQueryContainer">The container which has the saved query defined.</param>
        ''' <remarks></remarks>
        Public Sub SetSavedQuery(ByVal pobjSavedQueryContainer As IObjectDictionary)
            ' Nothing is ignored and leaves any earlier setting in place. A one-entry dictionary
            ' is unwrapped to its ISPFQuery interface; any other count, including zero, is kept as
            ' a container.
            If Not (pobjSavedQueryContainer Is Nothing) Then
                If pobjSavedQueryContainer.Count = 1 Then
                    mobjSavedQuery = pobjSavedQueryContainer.Item(0).Interfaces("ISPFQuery")
                Else
                    ' Setting one field does not clear the other. If both end up set, the single
                    ' query wins on the next request.
                    mobjSavedQueryContainer = pobjSavedQueryContainer
                End If
            End If
        End Sub

        ''' <summary>
        '''  Internal function to return the form to display an object for the mentioned purpose.
        ''' </summary>
        ''' <param name="pobjIObject">The Object to be Created/Updated/Queried/Informed</param>        
        ''' <param name="pobjOverrideClassification">Override Classification (Optional) - A classification can be provided to use it as the UpdateClassification for UPDATE SPFFormPurposeMode</param>
        ''' <param name="pobjMethod">Method to be used for GetFormByClassification - ISPFMethod object.</param>
        ''' <returns>Form Response Object. </returns>
        ''' <remarks></remarks>
        Private Function InternalGetFormForObject(ByVal pobjIObject As IObject, _
                                                    ByVal pobjOverrideClassification As IObject, _
                                                    ByVal pstrOverrideClassDef As String, _
                                                    ByVal pstrRelDefToClassDef As String, _
                                                    ByVal pobjMethod As ISPFMethod) As FormResponseObj

            Dim lclsClientSchemaVersion As IClassDef
            Dim lclsFormResponseObj As FormResponseObj
            Dim lclsServerRequest As ServerRequest
            Dim lclsStopWatch As System.Timers.StopWatch
            lclsStopWatch = New System.Timers.StopWatch

            lclsStopWatch.Start()
            ' pobjIObject is dereferenced here, so it must not be Nothing, even though
            ' OnBuildServerRequest would tolerate Nothing.
            lclsClientSchemaVersion = GetClass.SPFSession.ClientSchema.Item(pobjIObject.ClassDefinitionUID)
            lclsStopWatch.Stop()
            lclsStopWatch.WriteToDebug(Me.GetType.ToString & " Get ClientSchema for Classdef " & pobjIObject.ClassDefinitionUID)

            ' This second timing covers building, executing and wrapping the GetObjForm request.
            lclsStopWatch.Start()

            lclsServerRequest = OnBuildServerRequest(pobjIObject, pobjMethod)

            If Not (pobjOverrideClassification Is Nothing) Then
                Dim lclsOverrideClassificationNode As XmlNode

                ' The OverrideClassification element goes under the /Query root of the request
                ' document. The classification node comes from another XmlDocument, so it must be
                ' deep-imported with ImportNode before AppendChild; appending it directly would
                ' throw.
                lclsOverrideClassificationNode = lclsServerRequest.Request.SelectSingleNode("/Query").AppendChild(lclsServerRequest.Request.CreateElement("OverrideClassification"))
                lclsOverrideClassificationNode.AppendChild(lclsServerRequest.Request.ImportNode(pobjOverrideClassification.GetObjectNode, True))

                ' Both attributes are written only when their strings are non-empty, so the server
                ' sees them as absent rather than blank.
                If pstrOverrideClassDef <> "" Then
                    DirectCast(lclsOverrideClassificationNode, XmlElement).SetAttribute("OverrideClassDef", pstrOverrideClassDef)
                End If

                If pstrRelDefToClassDef <> "" Then
                    DirectCast(lclsOverrideClassificationNode, XmlElement).SetAttribute("OverrideRelDef", pstrRelDefToClassDef)
                End If
            End If

            lclsServerRequest.Execute()

            lclsFormResponseObj = New FormResponseObj(GetClass.SPFSession, lclsServerRequest.Response)

            lclsStopWatch.Stop()
            lclsStopWatch.WriteToDebug(Me.GetType.ToString & " GetFormForObject")

            Return lclsFormResponseObj

        End Function

        ''' <summary>
        ''' Builds the GetObjForm request. pobjMethod is required; ClientAPI and SPFArgument1 are
        ''' skipped when null or whitespace, and the object node only when an object is given.
        ''' </summary>
        Public Function OnBuildServerRequest(ByVal pobjIObject As IObject, ByVal pobjMethod As ISPFMethod) As ServerRequest
            ' Get the GetObjForm request and populate with the standard values.
            Dim lclsRequest As ServerRequest = GetClass.SPFSession.CreateRequest("GetObjForm")

            lclsRequest.AddQueryElement("MethodUID", pobjMethod.IObject.UID)
            If Not String.IsNullOrWhiteSpace(pobjMethod.ClientAPI) Then lclsRequest.AddQueryElement("SPFClientAPI", pobjMethod.ClientAPI)
            If Not String.IsNullOrWhiteSpace(pobjMethod.SPFArgument1) Then lclsRequest.AddQueryElement("SPFArgument1", pobjMethod.SPFArgument1)
            If Not (pobjIObject Is Nothing) Then lclsRequest.AddQueryElement(pobjIObject.GetObjectNode)
            lclsRequest.AddQueryElement("Purpose", Name)

            Return lclsRequest
        End Function

        ''' <summary>
        ''' These fields hold state from SetSavedQuery until the next GetFormByClassDef or
        ''' GetFormByClassification call, which clears both.
        ''' </summary>
        Private mobjSavedQuery As ISPFQuery = Nothing
        Private mobjSavedQueryContainer As IObjectDictionary = Nothing

    End Class
End Namespace
