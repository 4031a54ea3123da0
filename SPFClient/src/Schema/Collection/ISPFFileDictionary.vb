' Wraps an ObjectDictionary of file objects so callers work with ISPFFile views and can drive file
' operations against the server and the local disk. Most server-facing methods follow one path:
' build a ServerRequest from the session, add this dictionary's objects node plus option elements,
' Execute, then instantiate objects from fixed XPath sections of the reply. ResolveReferences
' raises the missing-reference event before the duplicate-reference event, and raises the second
' only while subscribers allow continuing. The local-disk methods read each file's local
' directory, file name and dynamic status properties to decide what to download, delete, open or
' report.
Option Explicit On

Imports System.Windows.Forms
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Interface
Imports SPF.Client.Schema.Model
Imports SPF.Utilities


Namespace Schema.Collection
    Public Class ISPFFileDictionary
        Inherits ObjectDictionary

#Region " Constructors "
        ''' <summary>
        ''' Binds the dictionary to the session used for every server request and object
        ''' instantiation below.
        ''' </summary>
        Public Sub New(ByVal pobjSPFSession As SPFSession)
            MyBase.New(pobjSPFSession)
        End Sub
#End Region

#Region " Events "
        Public Event HandleMissingReferences(ByVal sender As IObjectDictionary, ByVal pobjEventArgs As ResolveReferencesArgs)
        Public Event HandleDuplicateReferences(ByVal sender As IObjectDictionary, ByVal pobjEventArgs As ResolveReferencesArgs)
#End Region

#Region " Default Properties "
        ''' <summary>
        ''' Looks up the entry by UID in the base dictionary and returns what it exposes under the
        ''' ISPFFile interface key.
        ''' </summary>
        Default Overloads ReadOnly Property Item(ByVal uid As String) As ISPFFile
            Get
                Return CType(MyBase.Item(uid).Interfaces("ISPFFile"), ISPFFile)
            End Get
        End Property
#End Region

#Region " Properties "
        ''' <summary>
        ''' Same as the default property, but keyed by OBID through the base ItemByObid lookup.
        ''' </summary>
        Public ReadOnly Property ItemByOBID(ByVal obid As String) As ISPFFile
            Get
                Return CType(MyBase.ItemByObid(obid).Interfaces("ISPFFile"), ISPFFile)
            End Get
        End Property
#End Region

#Region " Public Methods "
        ''' <summary>
        ''' Tell subscribers what to do when we have missing references.
        ''' </summary>
        Public Overridable Function OnHandleMissingReferences(ByVal pobjResolveReferenceArgs As ResolveReferencesArgs) As Boolean
            ' Subscribers run synchronously here and signal whether to go on by setting Continue
            ' on the shared args object, which is then read back as the result.
            RaiseEvent HandleMissingReferences(Me, pobjResolveReferenceArgs)
            Return pobjResolveReferenceArgs.Continue
        End Function

        ''' <summary>
        ''' Tell subscribers what to do when we have duplicate references (usually pick one).
        ''' </summary>
        Public Overridable Function OnHandleDuplicateReferences(ByVal pobjResolveReferenceArgs As ResolveReferencesArgs) As Boolean
            ' Same contract as OnHandleMissingReferences: handlers see the same args object and
            ' their Continue value is returned.
            RaiseEvent HandleDuplicateReferences(Me, pobjResolveReferenceArgs)
            Return pobjResolveReferenceArgs.Continue
        End Function

        ''' <summary>
        ''' Sends the referrers of both the given container and this dictionary to the server in one
        ''' ResolveReferences request. It packages the reply into a ResolveReferencesArgs that the
        ''' caller receives whether or not handlers asked to stop.
        ''' </summary>
        Public Overridable Function ResolveReferences(ByVal pobjContainer As IObjectDictionary) As ResolveReferencesArgs
            Dim objServerRequest As ServerRequest = New ServerRequest(Me.SPFSession, "ResolveReferences")
            Dim objAllReferrants As ObjectDictionary
            Dim objMissingRefs As IObjectDictionary
            Dim objDuplicateRefs As IObjectDictionary
            Dim objRelsToCreate As IObjectDictionary
            Dim objRelsToDelete As IObjectDictionary
            Dim objResolveReferencesArgs As ResolveReferencesArgs
            Dim blnContinue As Boolean

            'Add objects to the request.
            objAllReferrants = New ObjectDictionary(Me.SPFSession)
            ' Both sets go into one combined dictionary so the server receives all referrers in a
            ' single query node; the passed container is added first, then this dictionary.
            objAllReferrants.AddRange(pobjContainer)
            objAllReferrants.AddRange(Me)

            objServerRequest.AddQueryElement(objAllReferrants.GetNode)
            objServerRequest.Execute()

            'Load the reply into objects.
            objMissingRefs = SPFSession.InstantiateObjects(objServerRequest.Response.SelectNodes("/Reply/Container[@MissingRefs]/*"))
            ' Each reply section is selected by its own XPath, and the counts checked below decide
            ' which events fire.
            objDuplicateRefs = SPFSession.InstantiateObjects(objServerRequest.Response.SelectNodes("/Reply/Container[@DuplicateRefs]/*"))
            objRelsToCreate = SPFSession.InstantiateObjects(objServerRequest.Response.SelectNodes("/Reply/NewRefRels/*"))
            objRelsToDelete = SPFSession.InstantiateObjects(objServerRequest.Response.SelectNodes("/Reply/RelsToDelete/*"))

            'Set the status of rel objects, since they won't update them selves server-side.
            Dim enRels As IObjectEnumerator = objRelsToCreate.GetEnumerator
            ' Every relationship in NewRefRels gets ObjectStatus.Created; relationships to delete
            ' keep the status they were instantiated with.
            Do While enRels.MoveNext
                enRels.Value.Status = ObjectStatus.Created
            Loop
            enRels = Nothing

            objResolveReferencesArgs = New ResolveReferencesArgs(objMissingRefs, objDuplicateRefs, objRelsToCreate, objRelsToDelete)

            ' Missing references are handled first; duplicates are only offered to subscribers
            ' when there were no missing ones or the missing-reference handlers left Continue
            ' true.
            blnContinue = True
            If objMissingRefs.Count > 0 Then
                blnContinue = OnHandleMissingReferences(objResolveReferencesArgs)
            End If

            If blnContinue AndAlso objDuplicateRefs.Count > 0 Then
                blnContinue = OnHandleDuplicateReferences(objResolveReferencesArgs)
            End If

            Return objResolveReferencesArgs
        End Function

        ''' <summary>
        ''' Adds an object to the dictionary.
        ''' </summary>
        Public Overloads Sub Add(ByVal value As ISPFFile)
            ' Stores the underlying IObject, so the ISPFFile view is derived again on each lookup.
            MyBase.Add(value.IObject)
        End Sub

        ''' <summary>
        ''' Adds a range of objects to the dictionary.
        ''' </summary>
        Public Overrides Sub AddRange(ByVal value As IObjectDictionary)
            ' Enumerates the source dictionary and adds each value individually with Add.
            Dim objEnumerator As IObjectEnumerator

            objEnumerator = value.GetEnumerator
            Do While objEnumerator.MoveNext
                Me.Add(objEnumerator.Value)
            Loop
            objEnumerator = Nothing
        End Sub

        ''' <summary>
        ''' Nested level comes from the current user's SPFNestedReferenceFileLevel and the column
        ''' set is "SPFObject". Each shorter overload fills defaults and forwards to the next,
        ''' ending at the four-argument version with cyclic objects and multiple configs both off.
        ''' </summary>
        Public Function ExpandFileNestedStructure() As StructuredObjectCollection
            Return ExpandFileNestedStructure(SPFSession.User.SPFNestedReferenceFileLevel.ToString, "SPFObject")
        End Function

        Public Function ExpandFileNestedStructure(ByVal pstrColumnSet As String) As StructuredObjectCollection
            Return ExpandFileNestedStructure(SPFSession.User.SPFNestedReferenceFileLevel.ToString, pstrColumnSet)
        End Function

        Public Function ExpandFileNestedStructure(ByVal pstrNestedLevel As String, ByVal pstrColumnSet As String) As StructuredObjectCollection
            Return ExpandFileNestedStructure(pstrNestedLevel, pstrColumnSet, False)
        End Function

        Public Function ExpandFileNestedStructure(ByVal pstrNestedLevel As String, ByVal pstrColumnSet As String, ByVal pblnShowCyclicObject As Boolean) As StructuredObjectCollection
            Return ExpandFileNestedStructure(pstrNestedLevel, pstrColumnSet, pblnShowCyclicObject, False)
        End Function

        ''' <summary>
        ''' Downloads and extends the objects in the calling dictionary to the level specified by pstrNestedLevel.
        ''' </summary>
        ''' <param name="pstrNestedLevel">A string representing an integer; the level to which nested objects are expanded</param>
        ''' <param name="pstrColumnSet">The column set to be used for expanded objects</param>
        ''' <returns>A StructuredObjectCollection containing the requested objects</returns>
        Public Function ExpandFileNestedStructure(ByVal pstrNestedLevel As String, ByVal pstrColumnSet As String, ByVal pblnShowCyclicObject As Boolean, ByVal pblnAddMultipleConfigs As Boolean) As StructuredObjectCollection
            ' The request carries this dictionary's objects node, then NestedLevel, ColumnSetName
            ' and ShowCyclicObject, the last as Boolean.ToString, i.e. "True" or "False".
            Dim requestServer As ServerRequest = Me.SPFSession.CreateRequest("ExpandFileNestedStructure")

            'Adding command line input as query element.
            requestServer.AddQueryElement(GetObjectsNode)
            requestServer.AddQueryElement("NestedLevel", pstrNestedLevel)
            requestServer.AddQueryElement("ColumnSetName", pstrColumnSet)
            requestServer.AddQueryElement("ShowCyclicObject", pblnShowCyclicObject.ToString)

            ' When requested, the shared utility attaches the query configs to the request.
            If pblnAddMultipleConfigs Then
                SPFUtilities.AddAllQueryConfigsToServerRequest(requestServer)
            End If

            'Execute.
            requestServer.Execute()

            ' Only the children of /Reply/Container are instantiated, and GetStructure arranges
            ' them into the nested StructuredObjectCollection returned to the caller.
            Return Me.SPFSession.InstantiateObjects(requestServer.Response.SelectNodes("/Reply/Container/*")).GetStructure
        End Function

        ''' <summary>
        ''' An empty directory means each file goes to its own SPFLocalDirectory; multiple configs
        ''' are off.
        ''' </summary>
        Public Overloads Sub DownloadFiles()
            DownloadFiles("")
        End Sub

        Public Overloads Sub DownloadFiles(ByVal pstrLocalDirectory As String)
            DownloadFiles(pstrLocalDirectory, False)
        End Sub

        Public Overloads Sub DownloadFiles(ByVal pstrLocalDirectory As String, ByVal pblnAddMultiConfigs As Boolean)
            Dim objFileColReply As ISPFFileDictionary
            Dim objFile As ISPFFile
            Dim strFullPath As String
            Dim objReq As ServerRequest
            Dim enFiles As IObjectEnumerator

            ' The server call is made even when this dictionary is empty; the objects node is only
            ' added when there is at least one entry.
            objReq = Me.SPFSession.CreateRequest("PrepareFilesForDownload")

            If Me.Count > 0 Then
                objReq.AddQueryElement(GetObjectsNode)
            End If

            If pblnAddMultiConfigs Then
                SPF.Utilities.SPFUtilities.AddAllQueryConfigsToServerRequest(objReq)
            End If

            objReq.Execute()
            ' Load the reply into a dictionary for easier accessibility.
            objFileColReply = New ISPFFileDictionary(Me.SPFSession)
            ' The files written to disk come from the server's reply container, not directly from
            ' this dictionary.
            objFileColReply.AddRange(Me.SPFSession.InstantiateContainer(objReq.Response.SelectSingleNode("/Reply/Container")))

            enFiles = objFileColReply.GetEnumerator
            Do While enFiles.MoveNext
                ' Entries whose ISPFFile cast comes back as Nothing are skipped.
                objFile = CType(enFiles.Value.Interfaces("ISPFFile"), ISPFFile)
                If Not objFile Is Nothing Then
                    strFullPath = ""
                    ' With no directory argument, the path is SPFLocalDirectory plus
                    ' SPFLocalFileName from the file's properties; otherwise it is the given
                    ' directory plus SPFLocalFileName. For example, "C:\Work" and "a.dwg" combine
                    ' to "C:\Work\a.dwg".
                    If pstrLocalDirectory = "" Then
                        strFullPath = System.IO.Path.Combine(objFile.Properties("SPFLocalDirectory").ToString, objFile.Properties("SPFLocalFileName").ToString)
                    Else
                        strFullPath = System.IO.Path.Combine(pstrLocalDirectory, objFile.Properties("SPFLocalFileName").ToString)
                    End If
                    If Not objFile.Properties("SPFLocalFileName").ToString Is Nothing Then
                        ' Fetches the file's URL into the computed path via FileUtilities.
                        FileUtilities.DownloadFile(objFile.URL, strFullPath)
                    End If
                End If
            Loop

            enFiles = Nothing
        End Sub

        ''' <summary>
        ''' Transfers the files to viewdir and makes them read only
        ''' </summary>
        Public Sub PrepareFilesForView()
            Dim objFileColReply As ISPFFileDictionary
            Dim objReq As ServerRequest

            ' Sends this dictionary's objects, when it has any, to the server's
            ' TransferFilesToViewDir command; the reply container is then instantiated into a new
            ' file dictionary.
            objReq = Me.SPFSession.CreateRequest("TransferFilesToViewDir")
            If Me.Count > 0 Then
                objReq.AddQueryElement(GetObjectsNode)
            End If

            objReq.Execute()

            ' Load the reply into a dictionary for easier accessibility.
            objFileColReply = New ISPFFileDictionary(Me.SPFSession)
            objFileColReply.AddRange(Me.SPFSession.InstantiateContainer(objReq.Response.SelectSingleNode("/Reply/Container")))
        End Sub

        ''' <summary>
        ''' Checks local copies in pstrCKOPath against each file's dynamic status for mode
        ''' "COPYTOLOCAL" or "CHECKOUT", compared case-insensitively; any other mode takes the
        ''' transfer branch. It returns a Reply document whose UpdLocalFiles, DelFiles, UnableToDel
        ''' and DontCopy elements hold FileIndex values. Each value is the zero-based position of
        ''' the file in this dictionary's structure. Files found already checked out or copied for
        ''' reference make the method throw once the loop finishes.
        ''' </summary>
        Public Function ValidateLocalClientFilesForCKO(ByVal pstrCKOPath As String, ByVal pstrMode As String) As Xml.XmlDocument
            Dim strLocalFilePath As String = ""
            Dim objReply As New System.Xml.XmlDocument
            Dim nodeDontCopy As Xml.XmlNode = Nothing
            Dim nodeReply As Xml.XmlNode
            Dim nodeChild As Xml.XmlNode
            Dim objClsObject As StructuredObject
            Dim objFile As ISPFFile
            Dim objTempFileStream As IO.FileStream
            Dim strTempFileName As String
            Dim strFileStatus As String
            Dim strDynIsLocal As String
            Dim strIsToBeTransfered As String
            Dim blnFilesReadytoPrepare As Boolean = True
            Dim strCheckedOutFiles As String
            Dim strCopiedForRefFiles As String

            ' Ensures a trailing backslash so the file name can be appended directly, e.g.
            ' "C:\CKO" becomes "C:\CKO\".
            If Not pstrCKOPath.EndsWith("\") Then
                strLocalFilePath = pstrCKOPath & "\"
            Else
                strLocalFilePath = pstrCKOPath
            End If

            'Form the root element
            nodeReply = objReply.CreateElement("Reply")
            ' The four list elements are created in fixed order under Reply and stay present even
            ' when no index is added to them.
            objReply.AppendChild(nodeReply)

            'Create the first element inside root: "UpdLocalFiles"
            Dim nodeUpdLocalFiles As Xml.XmlNode
            nodeUpdLocalFiles = objReply.CreateElement("UpdLocalFiles")
            nodeReply.AppendChild(nodeUpdLocalFiles)

            'Create the second element inside root: "DelFiles"
            Dim nodeDelFiles As Xml.XmlNode
            nodeDelFiles = objReply.CreateElement("DelFiles")
            nodeReply.AppendChild(nodeDelFiles)

            'Create third element inside root: "UnableToDel"
            Dim nodeUnableToDel As Xml.XmlNode
            nodeUnableToDel = objReply.CreateElement("UnableToDel")
            nodeReply.AppendChild(nodeUnableToDel)

            'Create the fourth element inside root: "DontCopy"
            nodeDontCopy = objReply.CreateElement("DontCopy")
            nodeReply.AppendChild(nodeDontCopy)

            'Initialize the lists of files checked out or copied for reference
            strCopiedForRefFiles = String.Empty
            strCheckedOutFiles = String.Empty
            If Not Me.GetStructure Is Nothing Then
                ' for each object, check the file status and the local file
                Dim intIndex As Integer = 0
                ' intIndex advances for every structured object, including those that land in no
                ' list, so indices stay aligned with the structure's enumeration order.
                For Each objClsObject In Me.GetStructure

                    ' The target path is the normalised directory followed by the file's
                    ' SPFLocalFileName.
                    objFile = CType(objClsObject.IObject.Interfaces("ISPFFile"), ISPFFile)
                    strTempFileName = strLocalFilePath & objFile.SPFLocalFileName
                    strFileStatus = objFile.DynAction
                    strDynIsLocal = objFile.DynIsLocal
                    strIsToBeTransfered = objFile.DynIsToBeTransfered

                    ' Reset for each file so the Catch blocks below can tell that File.Open itself
                    ' failed.
                    objTempFileStream = Nothing

                    'When we create reference relationship between two objects, we copy the file
                    'of the child object on the parent. If this happens, the
                    'DynIsAlreadyCopiedForReference property is True. While doing Checkout
                    'the local file is then not marked for deletion, so that it is not overwritten.
                    If pstrMode.ToUpper = "CHECKOUT" AndAlso Not objFile.DynIsAlreadyCopiedForReference Is Nothing Then
                        ' The flag is never set back to True. Once one file is already copied for
                        ' reference, no later file in the loop is added to DelFiles in the
                        ' transfer branch.
                        If objFile.DynIsAlreadyCopiedForReference.ToUpper = "TRUE" Then
                            blnFilesReadytoPrepare = False
                        End If
                    End If

                    ' Local status is compared upper-cased, and a missing status counts as empty.
                    Dim strLocalFileStatus As String = String.Empty
                    If Not objFile.DynLocalFileStatus Is Nothing Then
                        strLocalFileStatus = objFile.DynLocalFileStatus.ToUpper
                    End If

                    If strLocalFileStatus = "CHECKEDOUT" _
                    OrElse strLocalFileStatus = "COPIEDFORREFERENCE" Then

                        ' The file's local status is cleared before its names are collected.
                        objFile.DynLocalFileStatus = ""

                        ' Checked-out names take precedence over copied-for-reference names for
                        ' the same file. Names are joined with "; ", so "a.dwg" then "b.dwg" give
                        ' "a.dwg; b.dwg".
                        If Not objFile.DynCheckedOutFiles Is Nothing AndAlso objFile.DynCheckedOutFiles.Length > 0 Then
                            If strCheckedOutFiles <> "" Then
                                strCheckedOutFiles = strCheckedOutFiles & "; " & objFile.DynCheckedOutFiles
                            Else
                                strCheckedOutFiles = objFile.DynCheckedOutFiles
                            End If
                        ElseIf Not objFile.DynCopiedForRefFiles Is Nothing AndAlso objFile.DynCopiedForRefFiles.Length > 0 Then
                            If strCopiedForRefFiles <> "" Then
                                strCopiedForRefFiles = strCopiedForRefFiles & "; " & objFile.DynCopiedForRefFiles
                            Else
                                strCopiedForRefFiles = objFile.DynCopiedForRefFiles
                            End If
                        Else
                            ' A file flagged as checked out or copied for reference but with
                            ' neither name list filled throws at once in COPYTOLOCAL or CHECKOUT
                            ' mode; in any other mode it is passed over.
                            If pstrMode.ToUpper = "COPYTOLOCAL" Then
                                Throw New SPFException(16097)
                            ElseIf pstrMode.ToUpper = "CHECKOUT" Then
                                Throw New SPFException(6818)
                            End If
                        End If

                    End If

                    ' DynUpdatingLocalFile is compared case-sensitively with "True"; a match lists
                    ' the index under UpdLocalFiles in addition to any list below.
                    If objFile.DynUpdatingLocalFile = "True" Then
                        nodeChild = objReply.CreateElement("FileIndex")
                        nodeChild.InnerText = intIndex.ToString
                        nodeUpdLocalFiles.AppendChild(nodeChild)
                    End If
                    ' Find which files need to be deleted
                    If pstrMode.ToUpper = "COPYTOLOCAL" Then
                        ' An existing local file is probed by opening it for append. If the open
                        ' succeeds the file is writable and listed for deletion; if File.Open
                        ' throws it is listed under UnableToDel. A file that does not exist goes
                        ' in no list.
                        If System.IO.File.Exists(strTempFileName) Then
                            Try
                                objTempFileStream = IO.File.Open(strTempFileName, IO.FileMode.Append)
                                If Not objTempFileStream Is Nothing Then
                                    objTempFileStream.Close()
                                    nodeChild = objReply.CreateElement("FileIndex")
                                    nodeChild.InnerText = intIndex.ToString
                                    nodeDelFiles.AppendChild(nodeChild)
                                End If
                            Catch
                                If objTempFileStream Is Nothing Then
                                    nodeChild = objReply.CreateElement("FileIndex")
                                    nodeChild.InnerText = intIndex.ToString
                                    nodeUnableToDel.AppendChild(nodeChild)
                                End If
                            End Try
                        End If

                    Else
                        ' Other modes depend on DynIsToBeTransfered. "True" runs the same append
                        ' probe, with DelFiles further gated by blnFilesReadytoPrepare. "False"
                        ' lists the file under DontCopy, and any other value adds nothing.
                        If strIsToBeTransfered = "True" Then
                            If System.IO.File.Exists(strTempFileName) Then
                                Try
                                    objTempFileStream = IO.File.Open(strTempFileName, IO.FileMode.Append)
                                    If Not objTempFileStream Is Nothing Then
                                        objTempFileStream.Close()
                                        If blnFilesReadytoPrepare Then
                                            nodeChild = objReply.CreateElement("FileIndex")
                                            nodeChild.InnerText = intIndex.ToString
                                            nodeDelFiles.AppendChild(nodeChild)
                                        End If
                                    End If
                                Catch
                                    If objTempFileStream Is Nothing Then
                                        nodeChild = objReply.CreateElement("FileIndex")
                                        nodeChild.InnerText = intIndex.ToString
                                        nodeUnableToDel.AppendChild(nodeChild)
                                    End If
                                End Try
                            End If
                        ElseIf strIsToBeTransfered = "False" Then
                            ' File will only copied to viewdir and nothing else will be done, so no need to delete local file or to make a backup of the local file
                            nodeChild = objReply.CreateElement("FileIndex")
                            nodeChild.InnerText = intIndex.ToString
                            nodeDontCopy.AppendChild(nodeChild)
                        End If
                    End If

                    intIndex = intIndex + 1
                Next
            End If

            ' The collected names choose the exception: only checked-out names, only
            ' copied-for-reference names, or both. Each case has its own message code per mode and
            ' passes the names as message arguments; with no names collected the reply is
            ' returned.
            If pstrMode.ToUpper = "COPYTOLOCAL" Then
                If strCopiedForRefFiles = String.Empty AndAlso strCheckedOutFiles <> String.Empty Then
                    Dim arrVariables() As String = {strCheckedOutFiles}
                    Throw New SPFException(16577, arrVariables)
                ElseIf strCopiedForRefFiles <> String.Empty AndAlso strCheckedOutFiles = String.Empty Then
                    Dim arrVariables() As String = {strCopiedForRefFiles}
                    Throw New SPFException(16578, arrVariables)
                ElseIf strCopiedForRefFiles <> String.Empty AndAlso strCheckedOutFiles <> String.Empty Then
                    Dim arrVariables() As String = {strCopiedForRefFiles, strCheckedOutFiles}
                    Throw New SPFException(16579, arrVariables)
                End If
            ElseIf pstrMode.ToUpper = "CHECKOUT" Then
                If strCopiedForRefFiles = String.Empty AndAlso strCheckedOutFiles <> String.Empty Then
                    Dim arrVariables() As String = {strCheckedOutFiles}
                    Throw New SPFException(16101, arrVariables)
                ElseIf strCopiedForRefFiles <> String.Empty AndAlso strCheckedOutFiles = String.Empty Then
                    Dim arrVariables() As String = {strCopiedForRefFiles}
                    Throw New SPFException(16100, arrVariables)
                ElseIf strCopiedForRefFiles <> String.Empty AndAlso strCheckedOutFiles <> String.Empty Then
                    Dim arrVariables() As String = {strCopiedForRefFiles, strCheckedOutFiles}
                    Throw New SPFException(16102, arrVariables)
                End If
            End If

            Return objReply
        End Function

        ''' <summary>
        ''' Deletes the local copy of each entry that exposes ISPFFile, exists on disk and is not
        ''' read-only; read-only files are left in place.
        ''' </summary>
        Public Sub DeleteFiles()
            Dim enFiles As IObjectEnumerator
            Dim objFile As ISPFFile

            enFiles = Me.GetEnumerator
            Do While enFiles.MoveNext
                If enFiles.Value.Interfaces.Contains("ISPFFile") Then
                    objFile = CType(enFiles.Value.Interfaces("ISPFFile"), ISPFFile)
                    If objFile.IsFileExists Then
                        If Not objFile.IsFileReadOnly Then
                            objFile.DeleteLocalFile()
                        End If
                    End If
                End If
            Loop

            enFiles = Nothing
        End Sub

        ''' <summary>
        ''' Same filter as the parameterless form, but each file's DeleteLocalFile receives the
        ''' checked-out directory.
        ''' </summary>
        Public Sub DeleteFiles(ByVal pstrCheckedOutDirPath As String)
            Dim enFiles As IObjectEnumerator
            Dim objFile As ISPFFile

            enFiles = Me.GetEnumerator
            Do While enFiles.MoveNext
                If enFiles.Value.Interfaces.Contains("ISPFFile") Then
                    objFile = CType(enFiles.Value.Interfaces("ISPFFile"), ISPFFile)
                    If objFile.IsFileExists Then
                        If Not objFile.IsFileReadOnly Then
                            objFile.DeleteLocalFile(pstrCheckedOutDirPath)
                        End If
                    End If
                End If
            Loop

            enFiles = Nothing
        End Sub

        ''' <summary>
        ''' Entries that also expose ISPFTEFSchemaFile open in their schema editor; all others are
        ''' opened by the path built from SPFLocalDirectory and SPFLocalFileName.
        ''' </summary>
        Public Sub RunEditor()
            Dim enFiles As IObjectEnumerator
            Dim objFile As ISPFFile
            Dim strFullPath As String

            enFiles = Me.GetEnumerator
            Do While enFiles.MoveNext
                objFile = CType(enFiles.Value.Interfaces("ISPFFile"), ISPFFile)
                If Not enFiles.Value.Interfaces.Contains("ISPFTEFSchemaFile") Then
                    strFullPath = System.IO.Path.Combine(objFile.SPFLocalDirectory, objFile.SPFLocalFileName)
                    objFile.RunEditor(strFullPath)
                Else
                    CType(enFiles.Value.Interfaces("ISPFTEFSchemaFile"), ISPFTEFSchemaFile).RunSchemaEditor()
                End If
            Loop

            enFiles = Nothing
        End Sub

        ''' <summary>
        ''' Short overloads default the nested level to the user's SPFNestedReferenceFileLevel and
        ''' turn off cyclic objects and multiple configs.
        ''' </summary>
        Public Function ExpandFileNestedStructureAndValidate(ByVal pstrColumnSet As String) As StructuredObjectCollection
            Return ExpandFileNestedStructureAndValidate(SPFSession.User.SPFNestedReferenceFileLevel.ToString, pstrColumnSet, False, False)
        End Function

        Public Function ExpandFileNestedStructureAndValidate(ByVal pstrNestedLevel As String, ByVal pstrColumnSet As String) As StructuredObjectCollection
            Return ExpandFileNestedStructureAndValidate(pstrNestedLevel, pstrColumnSet, False, False)
        End Function

        ''' <summary>
        ''' Expands the structure like ExpandFileNestedStructure, then prunes children. A child is
        ''' dropped from a parent's Children when the child is also in this dictionary and both
        ''' reach the same End2 object, by OBID, through SPFFileComposition.
        ''' </summary>
        Public Function ExpandFileNestedStructureAndValidate(ByVal pstrNestedLevel As String, ByVal pstrColumnSet As String, ByVal pblnShowCyclicObject As Boolean, ByVal pblnAddMultiConfigs As Boolean) As StructuredObjectCollection
            Dim objStructureObjects As StructuredObjectCollection
            Dim strNestedLevel As String

            strNestedLevel = pstrNestedLevel

            ' A blank or whitespace level falls back to the user's default, whereas
            ' ExpandFileNestedStructure passes the string through as given.
            If String.IsNullOrWhiteSpace(strNestedLevel) Then
                strNestedLevel = SPFSession.User.SPFNestedReferenceFileLevel.ToString()
            End If

            objStructureObjects = ExpandFileNestedStructure(strNestedLevel, pstrColumnSet, pblnShowCyclicObject, pblnAddMultiConfigs)

            For Each objFileStrObj As StructuredObject In objStructureObjects

                Dim objRels As IRelDictionary = objFileStrObj.IObject.GetEnd1Relationships()

                If Not objRels Is Nothing AndAlso objRels.Count > 0 Then

                    ' The parent's SPFFileComposition End2 is the reference object for comparison;
                    ' parents without that relationship keep all their children.
                    Dim objRel As IRel = objRels.GetRel("SPFFileComposition", ExpandRelationSource.Auto)

                    If Not objRel Is Nothing Then

                        Dim objObjToRemain As IObject = objRel.GetEnd2

                        ' Children are copied first so that removing from objFileStrObj.Children
                        ' does not alter the collection being enumerated.
                        Dim childList As StructuredObjectCollection = New StructuredObjectCollection()

                        For Each child As StructuredObject In objFileStrObj.Children
                            childList.Add(child)
                        Next

                        For Each objFileChildStrObj As StructuredObject In childList

                            Dim objFileChild As IObject = objFileChildStrObj.IObject

                            ' Only children that are themselves in this dictionary can be removed;
                            ' children reached only through expansion stay.
                            If Me.Contains(objFileChild) Then
                                Dim objChildRels As IRelDictionary = objFileChild.GetEnd1Relationships()
                                If Not objChildRels Is Nothing AndAlso objChildRels.Count > 0 Then
                                    Dim objRemRel As IRel = objChildRels.GetRel("SPFFileComposition", ExpandRelationSource.Auto)
                                    If Not objRemRel Is Nothing Then
                                        Dim objRemObj As IObject = objRemRel.GetEnd2
                                        ' Example: if the parent's and the child's
                                        ' SPFFileComposition both end at the object with OBID X,
                                        ' the child is removed; if the child's ends at another
                                        ' object, it stays.
                                        If objObjToRemain.OBID = objRemObj.OBID Then
                                            CType(objFileStrObj.Children, StructuredObjectCollection).Remove(objFileChildStrObj)
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    End If

                End If

            Next

            Return objStructureObjects
        End Function
#End Region

    End Class
End Namespace
