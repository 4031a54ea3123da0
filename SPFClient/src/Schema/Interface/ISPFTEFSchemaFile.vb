' Launches an external schema editor on this schema file. It fetches plant and tool data from the
' server, works out where the file lives, writes an .eds session XML describing the plant's
' registered tools and their parameters, and starts SchemaEditor.exe with that session file. The
' parameterless RunSchemaEditor drives the flow: it calls GetAllToolInformation, GetEDSFileName
' and the file download, then hands over to the overload, which checks the file type, calls
' CreateEDSFile and resolves the editor folder through ISPFRegistryAccess. Three values computed
' in the first method (the .eds path, the trimmed server URL and the !Y/!N access flag) pass only
' as arguments and are consumed by CreateEDSFile.
Imports System.Xml
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Diagnostics

Namespace Schema.Interface
Public Class ISPFTEFSchemaFile
    Inherits ISPFFile

#Region "Other Properties"
    Protected Overrides Sub OnInitialiseProperties()
    End Sub

    Public Sub New(pobjParent As ClassBase)
        MyBase.New(pobjParent)
        ' Set after MyBase.New, so any value the ISPFFile constructor placed in this field is
        ' replaced with ISPFTEFSchemaFile.
        mstrInterfaceDefinitionUID = "ISPFTEFSchemaFile"
    End Sub
#End Region

    ' The EDS file product will fetch the registered tool name from EDS file and provides the
    ' same in its input xml file to edit. So if we dont know the toolname, then it wont return
    ' the correct CMF file
    ' Pass as an attribute to get the file name:
    'Plant Name, Server Name, Source Tool Name
    'Build EDS file from the information
    Public Sub RunSchemaEditor()
        Dim objRegistryAccess As New SPFRegistryAccess
        Dim objToolInformation As IObjectDictionary
        ' This is a server round trip. The result is later passed unchanged to CreateEDSFile,
        ' which needs exactly one plant in it.
        objToolInformation = GetAllToolInformation()
        Dim objPlant As IObject = Nothing
        Dim lstrSchemaFileLocation As String = "", EDSOutputFile As String = ""

        If Not objToolInformation Is Nothing AndAlso objToolInformation.Count > 0 Then
            Dim objPlants As IObjectDictionary = objToolInformation.Items("ISPFPlant")
            If Not objPlants Is Nothing AndAlso objPlants.Count > 0 Then
                ' Only the first plant is used to name the .eds file, even if several came back;
                ' CreateEDSFile later writes nothing unless there is exactly one.
                objPlant = objPlants.Item(0)
                lstrSchemaFileLocation = Me.IObject.SPFSession.SPFConnection.ServerURL
                ' Cuts the last segment off the server URL, so a URL ending in /site/api becomes
                ' one ending in /site. That value is both the URL attribute of the session file
                ' and the input to GetEDSFileName.
                lstrSchemaFileLocation = Mid(lstrSchemaFileLocation, 1, InStrRev(lstrSchemaFileLocation, "/") - 1)
                EDSOutputFile = GetEDSFileName(lstrSchemaFileLocation, objPlant.Name, CType(Me.IObject.Interfaces("ISPFFile"), ISPFFile).SPFLocalDirectory)
            End If
        End If

        ' Both host names are upper-cased so that a difference in case alone does not send the
        ' code down the download branch.
        Dim lstrHostName As String = System.Net.Dns.GetHostName().ToUpper()
        ' The !N or !Y flag is appended straight after the file path in the Configuration element
        ' of the .eds file. !Y is chosen only when the file is read in place on this machine.
        Dim lstrCMFHostName As String = "!N"
        Dim lstrServerURL As String = ""
        Dim lobjISPFFile As ISPFFile
        lobjISPFFile = Me.IObject.Interfaces("ISPFFile")
        lstrServerURL = lobjISPFFile.SPFLocalHostName.ToUpper()
        Dim lstrDownloadedFileName As String = ""
        Dim blnIsFileDownloadSuccess As Boolean = False
        Dim objFileType As IObject

        objFileType = GetFileType()
        lstrDownloadedFileName = System.IO.Path.Combine(lobjISPFFile.SPFLocalDirectory, lobjISPFFile.SPFLocalFileName)

        ' We need to check if the cmf file is on the same machine, if so pass that location to genfilename function
        If lstrHostName = lstrServerURL Then
            ' On the same machine, the file must already exist at its local directory and name;
            ' otherwise error 6396 is raised with that path.
            If Not (System.IO.File.Exists(lstrDownloadedFileName)) Then
                blnIsFileDownloadSuccess = False
                Throw New SPFException(6396, {lstrDownloadedFileName})
            Else
                blnIsFileDownloadSuccess = True
                lstrCMFHostName = "!Y"
            End If
        Else
            ' On a different machine, the file is copied into the TEMP folder and then marked
            ' read-only there.
            Dim lstrLaunchDirectory As String = System.Environment.GetEnvironmentVariable("TEMP")
            Try
                lstrDownloadedFileName = lobjISPFFile.Download(lstrLaunchDirectory)
                lstrCMFHostName = "!N"
                ' File downloaded throws an errror if the destination folder doesnot have write permissions
                'Set the Downloaded File to read only for user
                System.IO.File.SetAttributes(lstrDownloadedFileName, IO.FileAttributes.ReadOnly)
                blnIsFileDownloadSuccess = True
            Catch ex As Exception
                blnIsFileDownloadSuccess = False
                ' Any failure in the download or the attribute change becomes error 16202,
                ' carrying the name part of whatever lstrDownloadedFileName holds at that point.
                Throw New SPFException(16202, {My.Computer.FileSystem.GetFileInfo(lstrDownloadedFileName).Name})
            End Try
        End If
        ' This flag can only be True here, since both failure branches throw.
        If blnIsFileDownloadSuccess Then
            ' An empty EDSOutputFile means no plant came back, and this is reported as error 16053
            ' instead of launching the editor.
            If Not objRegistryAccess Is Nothing AndAlso Not objToolInformation Is Nothing AndAlso _
                    Not String.IsNullOrWhiteSpace(EDSOutputFile) Then
                ' Argument order matters here. The trimmed server URL goes into pstrServerURL, the
                ' resolved file path into lstrCMFFileLocation and the !Y/!N flag into
                ' pstrSchemaAccess.
                RunSchemaEditor(objRegistryAccess, objToolInformation, EDSOutputFile, lstrSchemaFileLocation, lobjISPFFile, lstrDownloadedFileName, lstrCMFHostName)
            Else
                Throw New SPFException(16053)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Acts only on .cmf files, judged by either the file type's extension or the local file name
    ''' containing .cmf; any other file returns silently. A False from CreateEDSFile, which happens
    ''' when the plant count is not one, becomes error 16053. A missing editor install folder simply
    ''' skips the launch.
    ''' </summary>
    Public Sub RunSchemaEditor(pobjRegistryAccess As ISPFRegistryAccess, pobjToolInformation As IObjectDictionary, _
                               pstrEDSOutputFile As String, pstrServerURL As String, pobjISPFFile As ISPFFile, _
                               lstrCMFFileLocation As String, pstrSchemaAccess As String)
        Dim objFileType As IObject = GetFileType()

        If (CType(objFileType.Interfaces("ISPFFileType"), ISPFFileType).SPFFileExtension.Contains(".cmf") Or pobjISPFFile.SPFLocalFileName.Contains(".cmf")) Then
            Dim HostName As String = ""
            HostName = pobjISPFFile.SPFLocalHostName
            If CreateEDSFile(pobjToolInformation, lstrCMFFileLocation, pstrServerURL, pstrEDSOutputFile, pstrSchemaAccess) Then
                Dim SchemaLocation As String = pobjRegistryAccess.GetSchemaEditorLocation()
                If Not String.IsNullOrWhiteSpace(SchemaLocation) Then
                    Dim SchemaFileToLaunch As String = System.IO.Path.Combine(SchemaLocation, "SchemaEditor.exe")
                    ' The session file path is wrapped in double quotes so that a path with spaces
                    ' reaches the editor as one argument. The started process is not waited on.
                    Dim objNotePad As Process = Process.Start(SchemaFileToLaunch, """" & pstrEDSOutputFile & """")
                End If
            Else
                Throw New SPFException(16053)
            End If
        End If
    End Sub


#Region "Private Methods"
#Region "Shared Methods"

    'This function creates EDS file
    Public Function CreateEDSFile(ByVal pobjToolInformation As IObjectDictionary, ByVal pstrCMFFileLocation As String, ByVal pstrURL As String, ByVal pstrEDSOutputFile As String, pstrSchemaAccess As String) As Boolean
        Dim blnSuccess As Boolean = False
        Dim strDBName As String = pstrEDSOutputFile
        Dim objEDSPMSWriter As XmlTextWriter = Nothing
        Try
            Dim objPlants As IObjectDictionary = pobjToolInformation.Items("ISPFPlant")
            Dim lngCount As Long = objPlants.Count

            ' With zero or several plants, blnSuccess stays False and no file is written; only
            ' exactly one plant produces the file.
            If lngCount = 1 Then
                blnSuccess = True
                Dim objPlant As IObject = objPlants.Item(0)

                '** Instantiate writer object.
                objEDSPMSWriter = New XmlTextWriter(strDBName, System.Text.Encoding.UTF8)

                '** Instantiate objects to be used
                Dim strPlantId As String
                Dim strSignatureConfigItemID As String
                Dim strSignatureConfigItemName As String
                Dim strRegisteredToolName As String
                Dim strRegisteredToolDescription As String
                Dim objPlantRels As IObjectDictionary
                Dim objSignatureConfigItemObj As IObject
                Dim objSchemaElementRels As IObjectDictionary
                Dim strSchemaElementParameterID As String
                Dim strSchemaElementParameterName As String
                Dim strSchemaElementParameterValue As String

                With objEDSPMSWriter

                    .Indentation = 0
                    '** Write the xml version and encoding at the top of the .xml file.
                    .WriteStartDocument(True)

                    '** Set the formatting property for the xml writer
                    .Formatting = Formatting.Indented

                    ' An indentation of 0 combined with Indented formatting puts each element on
                    ' its own line without leading spaces.
                    .Indentation = 0
                    '** Writing tags.
                    .WriteStartElement("Container")
                    '** Writing tags.
                    .WriteStartElement("SPF")

                    .WriteAttributeString("URL", pstrURL)
                    .WriteAttributeString("Plant", objPlant.Name)
                    .WriteStartElement("REGISTEREDTOOLS")

                    ' Signature items are the end-1 objects of SPFTEFSignatureConfigurationItem
                    ' relationships whose end 2 is the plant. Each becomes a REGISTEREDTOOL
                    ' element carrying its ISPFTEFTool name and description.
                    objPlantRels = objPlant.GetEnd2Relationships().GetRels("SPFTEFSignatureConfigurationItem").GetEnd1s()
                    Dim objPlantRelsEnumerator = objPlantRels.GetEnumerator()
                    While objPlantRelsEnumerator.MoveNext()
                        objSignatureConfigItemObj = objPlantRelsEnumerator.Value()
                        strSignatureConfigItemID = objSignatureConfigItemObj.OBID
                        strSignatureConfigItemName = objSignatureConfigItemObj.Name
                        strPlantId = objSignatureConfigItemObj.OBID
                        strRegisteredToolName = objSignatureConfigItemObj.Interfaces("ISPFTEFTool").Properties("SPFTEFToolName").ToString()
                        strRegisteredToolDescription = objSignatureConfigItemObj.Interfaces("ISPFTEFTool").Properties("SPFTEFToolDescription").ToString()
                        .WriteStartElement("REGISTEREDTOOL")
                        .WriteAttributeString("Signature", strSignatureConfigItemName)
                        .WriteAttributeString("Toolname", strRegisteredToolName)
                        .WriteAttributeString("SourceDescription", strRegisteredToolDescription)

                        ' Tool parameters are followed in the opposite direction, from the
                        ' signature item at end 1 to the parameter objects at end 2.
                        objSchemaElementRels = objSignatureConfigItemObj.GetEnd1Relationships().GetRels("SPFTEFSignatureToolParameter").GetEnd2s()
                        Dim objSchemaElementRelsEnum = objSchemaElementRels.GetEnumerator()
                        While objSchemaElementRelsEnum.MoveNext()
                            strSchemaElementParameterID = objSchemaElementRelsEnum.Value.OBID
                            strSchemaElementParameterName = objSchemaElementRelsEnum.Value.Name

                            strSchemaElementParameterValue = objSchemaElementRelsEnum.Value.Interfaces("ISPFTEFToolParameter").Properties("SPFTEFToolParameterValue").ToString
                            ' For these two tool names the parameter name is upper-cased, so a
                            ' name Units becomes UNITS; all other tools keep the name as stored.
                            If strRegisteredToolName.ToUpper() = "SMARTPLANTPID" Or strRegisteredToolName.ToUpper() = "SMARTPLANTELECTRICAL" Then
                                strSchemaElementParameterName = strSchemaElementParameterName.ToUpper()
                            End If
                            .WriteStartElement("TOOLPARAMETER")
                            .WriteAttributeString("Name", strSchemaElementParameterName)
                            .WriteAttributeString("Value", strSchemaElementParameterValue)
                            .WriteEndElement()
                        End While
                        ' A tool with no parameters still gets one empty TOOLPARAMETER element,
                        ' written with a full end tag rather than a self-closing one.
                        If objSchemaElementRels.Count = 0 Then
                            .WriteStartElement("TOOLPARAMETER")
                            .WriteFullEndElement()
                        End If

                        .WriteEndElement()
                    End While

                    ' Closes REGISTEREDTOOLS. The next WriteEndElement closes SPF, which makes
                    ' Configuration a sibling of SPF under Container.
                    .WriteEndElement()

                    .WriteEndElement()
                    .WriteStartElement("Configuration")
                    ' Writes two lines, one tagged `S` and one tagged `ActS`. Each holds the file
                    ' path immediately followed by the access flag, for example C:\temp\a.cmf!N.
                    .WriteString(vbCrLf + "`S`" + pstrCMFFileLocation + pstrSchemaAccess + _
                                 vbCrLf + "`ActS`" + pstrCMFFileLocation + pstrSchemaAccess + vbCrLf)
                    .WriteEndElement()
                    .WriteEndDocument()
                    .Close()
                    ' The trace runs after the writer has been closed, so the message marks a
                    ' completed file.
                    Tracing.Info(TracingTypes.ClientProcessing, String.Concat("Creating the .eds session file at location:", strDBName))
                End With
            End If

        Catch ex As Exception
            Tracing.Info(TracingTypes.ClientProcessing, String.Concat("Error creating the .eds session file at location:", strDBName))
            ' On failure the writer is closed so the partly written file is not left open. Any
            ' error from that close is swallowed, so the original exception is the one rethrown.
            If Not objEDSPMSWriter Is Nothing Then
                Try
                    objEDSPMSWriter.Close()
                Catch
                End Try
            End If
            Throw ex
        End Try
        Return blnSuccess
    End Function

    Public Function GetAllToolInformation() As IObjectDictionary
        Dim lobjReq As New Administration.ServerRequest(Me.IObject.SPFSession, "GetPlants")
        ' Asks the server for all tools with no single-tool filter. The reply's Container children
        ' are instantiated into the dictionary that RunSchemaEditor then reads through the
        ' ISPFPlant key.
        lobjReq.AddQueryElement("GetAllTools", "True")
        lobjReq.AddQueryElement("ToolID", "")
        lobjReq.AddQueryElement("UseCreateConfigScope", "True")
        lobjReq.Execute()
        Dim MyObjects As IObjectDictionary
        MyObjects = Me.IObject.SPFSession.InstantiateObjectsInToContainer(lobjReq.Response.SelectSingleNode("/Reply/Container").ChildNodes)

        Return MyObjects
    End Function


    Public Function GetEDSFileName(ByVal pstrServerURL As String, ByVal pstrPlantName As String, ByVal pstrCMFFilePath As String) As String
        Dim lstrEDSFileName As String = ""
        Dim lstrArrayofServerName As String()
        Dim lstrServerName As String
        lstrArrayofServerName = pstrServerURL.Split("/"c)
        lstrServerName = lstrArrayofServerName(2)

        ' The .eds file goes next to the local copy when that directory exists, and into the user
        ' temp path otherwise. For host srv and plant P.1, the name is EFSchema_srv_P_1.eds.
        If System.IO.Directory.Exists((pstrCMFFilePath)) Then
            lstrEDSFileName = pstrCMFFilePath & "\" & "EFSchema_" & ConvertToWindowsName(lstrServerName & "_" & pstrPlantName) & ".eds"
        Else
            lstrEDSFileName = System.IO.Path.GetTempPath & "EFSchema_" & ConvertToWindowsName(lstrServerName & "_" & pstrPlantName) & ".eds"
        End If

        Return lstrEDSFileName
    End Function

    ''' <summary>
    ''' Convert a object name to windows encode, i.e. replace windows reserved characters \/:*?"<>| with _ and remove leading and ending 
    ''' spaces. 
    ''' </summary>   
    ''' <param name="pStrName">name to encode</param>
    ''' <returns>Windows encoded name</returns>
    Private Function ConvertToWindowsName(ByVal pStrName As String) As String
        ' Besides the reserved characters in the summary, & , . and ; are also replaced. Each
        ' character is replaced separately, so every offending character yields its own
        ' underscore.
        Dim lstrConvert As String = ""

        'Remove the leading and ending spaces
        lstrConvert = Trim(pStrName)

        'hex(26) is &
        lstrConvert = Replace(lstrConvert, Chr(38), "_", 1, -1, CompareMethod.Text)

        'hex(2A) is *
        lstrConvert = Replace(lstrConvert, Chr(42), "_", 1, -1, CompareMethod.Text)

        'hex(5C) is \
        lstrConvert = Replace(lstrConvert, Chr(92), "_", 1, -1, CompareMethod.Text)

        'hex(3A) is :
        lstrConvert = Replace(lstrConvert, Chr(58), "_", 1, -1, CompareMethod.Text)

        'hex(2C) is ,
        lstrConvert = Replace(lstrConvert, Chr(44), "_", 1, -1, CompareMethod.Text)

        'hex(22) is "
        lstrConvert = Replace(lstrConvert, Chr(34), "_", 1, -1, CompareMethod.Text)

        'hex(2F) is /
        lstrConvert = Replace(lstrConvert, Chr(47), "_", 1, -1, CompareMethod.Text)

        'hex(3E) is >
        lstrConvert = Replace(lstrConvert, Chr(62), "_", 1, -1, CompareMethod.Text)

        'hex(3C) is <
        lstrConvert = Replace(lstrConvert, Chr(60), "_", 1, -1, CompareMethod.Text)

        'hex(2E) is . 
        lstrConvert = Replace(lstrConvert, Chr(46), "_", 1, -1, CompareMethod.Text)

        'hex(7C) is |
        lstrConvert = Replace(lstrConvert, Chr(124), "_", 1, -1, CompareMethod.Text)

        'hex(3F) is ?
        lstrConvert = Replace(lstrConvert, Chr(63), "_", 1, -1, CompareMethod.Text)

        'hex(3B) is ;
        lstrConvert = Replace(lstrConvert, Chr(59), "_", 1, -1, CompareMethod.Text)

        Return lstrConvert
    End Function
#End Region

#End Region

End Class
End Namespace
