' A typed dictionary of document versions that sends server requests built from its own objects
' and reshapes the replies. Lookups return each stored object's "ISPFDocumentVersion" interface,
' while Add stores the underlying IObject. The ExpandDocNestedStructure overloads fill in defaults
' and call the three-argument version, which sends one request. ValidateForCheckOut replaces this
' dictionary's structure with the server's reply, then validates each document's files locally
' through an ISPFFileDictionary and merges the results into one XML reply.
' GetStructureForUpdateReferences relies on SubmitServerRequest_ValidateDocForUpdateReferences,
' and SubmitServerRequest_UpdateOutofDateReferences sends a Loader request and returns any
' failures.
Imports System.Xml

Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Interface
Imports SPF.Client.Schema
Imports SPF.Client.Utility

Namespace Schema.Collection
Public Class ISPFDocVersionDictionary
    Inherits ObjectDictionary


    ''' <summary>
    ''' The session is handed to the base dictionary, and every request below is created through
    ''' this SPFSession.
    ''' </summary>
    Public Sub New(ByVal pobjSPFSession As SPF.Client.Administration.SPFSession)
        MyBase.New(pobjSPFSession)
    End Sub
    ''' <summary>
    ''' Shadows hides the base Item, so a caller holding this object as an ObjectDictionary still
    ''' gets the base result, not the interface.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal uid As String) As ISPFDocumentVersion
        Get
            Return MyBase.Item(uid).Interfaces("ISPFDocumentVersion")
        End Get
    End Property
    Public Shadows ReadOnly Property ItemByOBID(ByVal obid As String) As ISPFDocumentVersion
        Get
            Return MyBase.ItemByObid(obid).Interfaces("ISPFDocumentVersion")
        End Get
    End Property
    ''' <summary>
    ''' Only value.IObject is stored, so the indexers above have to fetch the interface again on
    ''' every lookup.
    ''' </summary>
    Public Overloads Sub Add(ByVal value As ISPFDocumentVersion)
        MyBase.Add(value.IObject)
    End Sub
    ''' <summary>
    ''' The nesting level defaults to the current user's SPFNestedReferenceFileLevel, and the column
    ''' set defaults to "SPFObject".
    ''' </summary>
    Public Function ExpandDocNestedStructure(pstrIncludeHiddenFiles As String) As StructuredObjectCollection
        Return ExpandDocNestedStructure(SPFSession.User.SPFNestedReferenceFileLevel.ToString(), "SPFObject", pstrIncludeHiddenFiles)
	End Function

    Public Function ExpandDocNestedStructure(ByVal pstrColumnSet As String, pstrIncludeHiddenFiles As String) As StructuredObjectCollection
        Return ExpandDocNestedStructure(SPFSession.User.SPFNestedReferenceFileLevel.ToString(), pstrColumnSet, pstrIncludeHiddenFiles)
    End Function

    ''' <summary>
    ''' All three arguments are sent to the server unchanged as strings, together with the objects
    ''' node of this dictionary.
    ''' </summary>
    Public Function ExpandDocNestedStructure(pstrNestedLevel As String, ByVal pstrColumnSet As String, pstrIncludeHiddenFiles As String) As StructuredObjectCollection

        Dim lobjServerRequest As SPF.Client.Administration.ServerRequest = SPFSession.CreateRequest("ExpandDocNestedStructure")
        Dim lobjObjColl As StructuredObjectCollection
        lobjServerRequest.AddQueryElement(GetObjectsNode())
        lobjServerRequest.AddQueryElement("NestedLevel", pstrNestedLevel)
        lobjServerRequest.AddQueryElement("IncludeHiddenFiles", pstrIncludeHiddenFiles)
        lobjServerRequest.AddQueryElement("ColumnSetName", pstrColumnSet)
        lobjServerRequest.Execute()

        ' Takes the child elements under Container, whereas the other requests here instantiate
        ' the Container node itself.
        lobjObjColl = SPFSession.InstantiateObjects(lobjServerRequest.Response.SelectNodes("/Reply/Container/*")).GetStructure

        Return (lobjObjColl)
    End Function

    ''' <summary>
    ''' Same as the three-argument overload, with the nested reference structure for reference files
    ''' copied (True).
    ''' </summary>
    Public Function ValidateForCheckOut(ByVal pstrCKOpath As String, ByVal pobjMethod As SPF.Client.Schema.Interface.ISPFMethod) As System.Xml.XmlDocument
        Return ValidateForCheckOut(pstrCKOpath, pobjMethod, True)
    End Function

    Public Function ValidateForCheckOut(ByVal pstrCKOpath As String, ByVal pobjMethod As SPF.Client.Schema.Interface.ISPFMethod, pblnCopyNestedReferenceStructure As Boolean) As System.Xml.XmlDocument
        Dim lobjServerRequest As SPF.Client.Administration.ServerRequest
        Dim lblnShowHiddenFiles, lblnCheckOutTopFiles As Boolean
        Dim lxmlRetReply, lxmlValiDocReply As System.Xml.XmlDocument
        Dim lxmlReplyNode As System.Xml.XmlNode
        Dim lxmlUpdLocalPaths As System.Xml.XmlNodeList
        Dim lxmlTempDocNode, lxmlAddedNode, lxmlDelFilesNode, lxmlUnableToDelNode, lxmlDontCopyNode As System.Xml.XmlNode
        Dim lobjObjectBrowserFilterCollection As StructuredObjectCollection
        Dim lobjSPFFileDictionary As ISPFFileDictionary
        Dim lstrTempObjColl As StructuredObjectCollection
        Dim lobjDocSO, lobjSubSO, ltempSO As SPF.Client.Schema.Model.StructuredObject
        Dim lobjIRRelDict As IRelDictionary
        Dim lobjIObj As SPF.Client.Schema.Interface.IObject

        lobjServerRequest = SPFSession.CreateRequest("ValidateLocalSPFFilesForCko")
        lblnShowHiddenFiles = True
        ' Only an argument equal to "FALSE" in any letter case turns the flag off; a missing
        ' method, a null argument or any other text such as "no" leaves it True.
        If Not pobjMethod Is Nothing AndAlso Not pobjMethod.SPFArgument1 Is Nothing AndAlso pobjMethod.SPFArgument1.ToUpper() = "FALSE" Then
            lblnShowHiddenFiles = False
        End If
        lblnCheckOutTopFiles = True
        If Not pobjMethod Is Nothing AndAlso Not pobjMethod.SPFArgument3 Is Nothing AndAlso pobjMethod.SPFArgument3.ToUpper() = "FALSE" Then
            lblnCheckOutTopFiles = False
        End If
        'Adding the objects to be checked out
        lobjServerRequest.AddQueryElement(GetObjectsNode())
        'Adding the Check Out (CKO) path
        lobjServerRequest.AddQueryElement("CheckOutDir", pstrCKOpath)
        'Adding the flag for whether to checkout the Top Files
        lobjServerRequest.AddQueryElement("CheckOutTopFiles", lblnCheckOutTopFiles.ToString)
        'Adding the local host name
        lobjServerRequest.AddQueryElement("LocalHostName", System.Environment.MachineName)
        'Adding the UID of the to be used CheckOut method
        If Not pobjMethod Is Nothing Then
            ' The method UID is sent only when a method is given, but the two flags are sent
            ' either way, defaulting to True.
            lobjServerRequest.AddQueryElement("MethodUID", pobjMethod.IObject.UID)
        End If

        'Adding the Flag to show the hidden files
        lobjServerRequest.AddQueryElement("ShowHiddenFiles", lblnShowHiddenFiles.ToString)
        'Adding the Copy Nested structure for Ref files option
        lobjServerRequest.AddQueryElement("CopyNestedStructureForRef", pblnCopyNestedReferenceStructure.ToString)

        'Executing the request on the server
        lobjServerRequest.Execute()

        lobjObjectBrowserFilterCollection = SPFSession.InstantiateContainer(lobjServerRequest.Response.SelectSingleNode("Reply/Container")).GetStructure 'getting the final docObjColl

        ' Builds the returned document: a Reply root with UnableToDel, DelFiles and DontCopy
        ' children, in that order, which the loops below fill.
        lxmlRetReply = New System.Xml.XmlDocument
        lxmlTempDocNode = Nothing
        lxmlDontCopyNode = Nothing
        lxmlReplyNode = lxmlRetReply.CreateElement("Reply")
        lxmlRetReply.AppendChild(lxmlReplyNode)

        lxmlUnableToDelNode = lxmlRetReply.CreateElement("UnableToDel")
        lxmlReplyNode.AppendChild(lxmlUnableToDelNode)
        lxmlDelFilesNode = lxmlRetReply.CreateElement("DelFiles")
        lxmlReplyNode.AppendChild(lxmlDelFilesNode)
        lxmlDontCopyNode = lxmlRetReply.CreateElement("DontCopy")
        lxmlReplyNode.AppendChild(lxmlDontCopyNode)
        ' Replaces this dictionary's structure with the server result, so the loop below walks
        ' that result, and later callers see it instead of the original structure.
        Me.SetStructure(lobjObjectBrowserFilterCollection)
        lobjSPFFileDictionary = New ISPFFileDictionary(Me.SPFSession)
        ' For each top-level document, its children and their children are flattened into one
        ' collection, each child followed by its own children; levels deeper than two are left
        ' out.
        For Each lobjDocSO In Me.GetStructure
            lstrTempObjColl = New StructuredObjectCollection
            For Each lobjSubSO In lobjDocSO.Children
                lstrTempObjColl.Add(lobjSubSO)
                For Each ltempSO In lobjSubSO.Children
                    lstrTempObjColl.Add(ltempSO)
                Next
            Next
            lobjSPFFileDictionary.SetStructure(lstrTempObjColl)
            ' The validation reply lists entries whose inner text is a position in the flattened
            ' collection just set on the file dictionary.
            lxmlValiDocReply = lobjSPFFileDictionary.ValidateLocalClientFilesForCKO(pstrCKOpath, "CheckOut")
            ' UpdLocalFiles entries are appended to DelFiles, the same node as the DelFiles
            ' entries below, so the returned reply has no UpdLocalFiles node.
            lxmlUpdLocalPaths = lxmlValiDocReply.SelectNodes("Reply/UpdLocalFiles/*")
            If Not lxmlUpdLocalPaths.Count <= 0 Then
                For Each lxmlTempDocNode In lxmlUpdLocalPaths
                    ' CInt turns the inner text into an index into the file structure; text that
                    ' is not a number throws an InvalidCastException.
                    lobjIObj = lobjSPFFileDictionary.GetStructure().Item(CInt(lxmlTempDocNode.InnerText)).IObject
                    ' ImportNode of a clone copies the object's XML into the reply document, so
                    ' appending it does not move the session object's own node.
                    lxmlAddedNode = lxmlDelFilesNode.AppendChild(lxmlRetReply.ImportNode(lobjIObj.GetNode().Clone, True))
                    lobjIRRelDict = lobjIObj.GetEnd1Relationships()
                    ' Only the first end-1 relationship is checked; if its DefUID is
                    ' "SPFFileComposition", that relationship's XML is nested under the file's
                    ' node; otherwise the file is added alone.
                    If Not lobjIRRelDict Is Nothing AndAlso lobjIRRelDict.Count > 0 AndAlso CType(lobjIRRelDict(0), IRel).DefUID = "SPFFileComposition" Then
                        lxmlAddedNode.AppendChild(lxmlRetReply.ImportNode(lobjIRRelDict(0).IObject.GetNode().Clone, True))
                    End If
                Next
            End If
            lxmlUpdLocalPaths = lxmlValiDocReply.SelectNodes("Reply/DelFiles/*")
            If Not lxmlUpdLocalPaths.Count <= 0 Then
                For Each lxmlTempDocNode In lxmlUpdLocalPaths
                    lobjIObj = lobjSPFFileDictionary.GetStructure().Item(CInt(lxmlTempDocNode.InnerText)).IObject
                    lxmlAddedNode = lxmlDelFilesNode.AppendChild(lxmlRetReply.ImportNode(lobjIObj.GetNode().Clone, True))
                    lobjIRRelDict = lobjIObj.GetEnd1Relationships()
                    If Not lobjIRRelDict Is Nothing AndAlso lobjIRRelDict.Count > 0 AndAlso CType(lobjIRRelDict(0), IRel).DefUID = "SPFFileComposition" Then
                        lxmlAddedNode.AppendChild(lxmlRetReply.ImportNode(lobjIRRelDict(0).IObject.GetNode().Clone, True))
                    End If
                Next
            End If
            ' Files that could not be deleted go to the UnableToDel node, kept apart from
            ' DelFiles.
            lxmlUpdLocalPaths = lxmlValiDocReply.SelectNodes("Reply/UnableToDel/*")
            If Not lxmlUpdLocalPaths.Count <= 0 Then
                For Each lxmlTempDocNode In lxmlUpdLocalPaths
                    lobjIObj = lobjSPFFileDictionary.GetStructure().Item(CInt(lxmlTempDocNode.InnerText)).IObject
                    lxmlAddedNode = lxmlUnableToDelNode.AppendChild(lxmlRetReply.ImportNode(lobjIObj.GetNode().Clone, True))
                    lobjIRRelDict = lobjIObj.GetEnd1Relationships()
                    If Not lobjIRRelDict Is Nothing AndAlso lobjIRRelDict.Count > 0 AndAlso CType(lobjIRRelDict(0), IRel).DefUID = "SPFFileComposition" Then
                        lxmlAddedNode.AppendChild(lxmlRetReply.ImportNode(lobjIRRelDict(0).IObject.GetNode().Clone, True))
                    End If
                Next
            End If
			' DontCopy entries are handled the same way and go to the DontCopy node.
			lxmlUpdLocalPaths = lxmlValiDocReply.SelectNodes("Reply/DontCopy/*")
            If Not lxmlUpdLocalPaths.Count <= 0 Then
                For Each lxmlTempDocNode In lxmlUpdLocalPaths
                    lobjIObj = lobjSPFFileDictionary.GetStructure().Item(CInt(lxmlTempDocNode.InnerText)).IObject
                    lxmlAddedNode = lxmlDontCopyNode.AppendChild(lxmlRetReply.ImportNode(lobjIObj.GetNode().Clone, True))
                    lobjIRRelDict = lobjIObj.GetEnd1Relationships()
                    If Not lobjIRRelDict Is Nothing AndAlso lobjIRRelDict.Count > 0 AndAlso CType(lobjIRRelDict(0), IRel).DefUID = "SPFFileComposition" Then
                        lxmlAddedNode.AppendChild(lxmlRetReply.ImportNode(lobjIRRelDict(0).IObject.GetNode().Clone, True))
                    End If
                Next
            End If
            ' Empties the file dictionary before the next document reuses it.
            lobjSPFFileDictionary.Clear()
        Next
        ' If the server returned no documents, the reply holds only the three empty child nodes.
        Return lxmlRetReply
    End Function

    ''' <summary>
    ''' Each second-level object from the server reply becomes a top-level entry of the result and
    ''' is also added to pobjMasterRefStructure, which is changed in place. Its children are copied
    ''' as they are under the result entry. Only each child's first child goes under the master
    ''' entry, as an IObject.
    ''' </summary>
    Public Function GetStructureForUpdateReferences(ByVal pblnExpandRel_12 As Boolean, ByVal pobjMethod As SPF.Client.Schema.Interface.ISPFMethod, ByVal pstrColumnSetUID As String, pobjMasterRefStructure As StructuredObjectCollection) As StructuredObjectCollection
        Dim lobjResultSOColl As StructuredObjectCollection = Me.SubmitServerRequest_ValidateDocForUpdateReferences(Me, pobjMethod, pstrColumnSetUID, pblnExpandRel_12)
        Dim lobjSO As SPF.Client.Schema.Model.StructuredObject = Nothing
        Dim lblnReferencesFound As Boolean = False

        Dim lobjDocObjColl As New StructuredObjectCollection
        For Each lobjSO In lobjResultSOColl
            For Each lobjSubSO As SPF.Client.Schema.Model.StructuredObject In lobjSO.Children
                Dim lobjSubSOInDoc As SPF.Client.Schema.Model.StructuredObject = lobjDocObjColl.Add(lobjSubSO.IObject)
                Dim lobjSubSOInMasterRefColl As SPF.Client.Schema.Model.StructuredObject = pobjMasterRefStructure.Add(lobjSubSO.IObject)
                For Each lobjRDObject As SPF.Client.Schema.Model.StructuredObject In lobjSubSO.Children
                    lblnReferencesFound = True
                    ' Each child must have at least one child of its own, or Children(0) fails.
                    Dim lobjRefObject As SPF.Client.Schema.Model.StructuredObject = lobjRDObject.Children(0)
                    CType(lobjSubSOInDoc.Children, StructuredObjectCollection).Add(lobjRDObject)
                    CType(lobjSubSOInMasterRefColl.Children, StructuredObjectCollection).Add(lobjRefObject.IObject())
                Next
            Next
        Next

        ' The flag is set on the first entry only: "True" if any reference child was found,
        ' "False" if there were entries but none had children, and nothing at all for an empty
        ' result.
        If lblnReferencesFound Then
            lobjDocObjColl(0).Properties.Add("ReferencesFound", "True")
        ElseIf lobjDocObjColl.Count > 0 Then
            lobjDocObjColl(0).Properties.Add("ReferencesFound", "False")
        End If
        Return lobjDocObjColl
    End Function

    ''' <summary>
    ''' The flag chooses the request: True asks for the references of the objects, False for what
    ''' refers to them. pobjMethod must not be Nothing, because its UID is read without a check.
    ''' </summary>
    Public Function SubmitServerRequest_ValidateDocForUpdateReferences(ByVal pobjBaseObjs As IObjectDictionary, ByVal pobjMethod As SPF.Client.Schema.Interface.ISPFMethod, ByVal pstrColumnSetUID As String, ByVal pblnExpandRel_12 As Boolean) As StructuredObjectCollection
        Dim lobjServerRequest As SPF.Client.Administration.ServerRequest = Nothing
        If pblnExpandRel_12 Then
            lobjServerRequest = SPFSession.CreateRequest("ValidateDocForUpdateReferences")
        Else
            lobjServerRequest = SPFSession.CreateRequest("ValidateDocForUpdateReferredBy")
        End If

        lobjServerRequest.AddQueryElement(pobjBaseObjs.GetObjectsNode)
        lobjServerRequest.AddQueryElement("ColumnSetName", pstrColumnSetUID)
        lobjServerRequest.AddQueryElement("MethodUID", pobjMethod.IObject.UID)

        ' The session's ShowAlwaysUpdateReferenceDialog setting is passed to the server as its
        ' string form.
        lobjServerRequest.AddQueryElement("ShowAlwaysUpdateReferenceDialog", SPFSession.SPFShowAlwaysUpdateReferenceDialog.ToString)
        lobjServerRequest.Execute()
        Return SPFSession.InstantiateContainer(lobjServerRequest.Response.SelectSingleNode("/Reply/Container")).GetStructure

    End Function

    'Function to submit Server Loader  Command
    Public Function SubmitServerRequest_UpdateOutofDateReferences(ByVal pobjBaseObjs As IObjectDictionary) As System.Collections.ArrayList


        ' Unlike the other requests, this one sends the whole node of the given dictionary
        ' (GetNode) instead of its objects node.
        Dim lobjServerRequest As SPF.Client.Administration.ServerRequest = Me.SPFSession.CreateRequest("Loader")

        lobjServerRequest.AddQueryElement(pobjBaseObjs.GetNode)
        lobjServerRequest.Execute()
        ' Callers get the failure exceptions when the server reports failures, and Nothing when
        ' the load succeeded.
        If lobjServerRequest.HasFailures Then
            Return (lobjServerRequest.GetFailureExceptions())
        Else
            Return Nothing
        End If
    End Function

End Class
End Namespace
