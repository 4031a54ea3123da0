' Exposes a file object's interface as string properties held in a shared property bag, and adds
' the server round trips that prepare, download, view and upload the file's content. Downloading
' asks the server to prepare the file, loads the reply container into the session, and then
' fetches the URL property into a local folder. Uploading needs SetFileInfo to have stored the
' local FileInfo first. Database files then go to the server's Upload.aspx page, and any other
' file goes to file-service endpoints built from vault replies, the local host first and then an
' optional remote host. Other helpers list file-server hosts, query the local file, and turn
' markup-policy replies into the nested option classes.
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema
Imports SPF.Client.Forms
Imports SPF.Utilities
Imports SPF.Constants
Imports SPF.Diagnostics
Imports SPF.Localization
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports System.Configuration
Imports System.Xml

Namespace Schema.Interface
	''' <summary>
	''' Interface wrapper registered under the name "ISPFFile". Almost every property is a thin
	''' pass-through to the inherited Properties collection, so values live in the base class's
	''' property bag rather than in fields here.
	''' </summary>
	Public Class ISPFFile
		Inherits InterfaceBase

        ''' <summary>
        ''' Local file handed over by SetFileInfo. It stays Nothing until that call, and every
        ''' upload path reads its FullName.
        ''' </summary>
        Private mnodFileInfo As FileInfo
        ''' <summary>
        ''' Scratch buffer for ViewableURI. It is overwritten on every read, so it never carries a
        ''' value from one call to the next.
        ''' </summary>
        Private mstrURL As String


		''' <summary>
		''' Hands the interface name and owning class to the base constructor, which links this
		''' wrapper to its parent object.
		''' </summary>
		Public Sub New(ByVal pobjParent As ClassBase)
			MyBase.New("ISPFFile", pobjParent)
		End Sub

		''' <summary>
		''' Nothing extra is registered here, so only the base class's initialisation applies.
		''' </summary>
		Protected Overrides Sub OnInitialiseProperties()
		End Sub
        
        ''' <summary>
        ''' Every string property below follows one pattern. The getter returns the display string
        ''' of the same-named entry, and the setter writes through that entry's SetValue, so flags
        ''' such as SPFIsFileCheckedOut are strings, not Booleans.
        ''' </summary>
        Public Property SPFLocalDirectory() As String
            Get
                Return GetPropertyDisplayString("SPFLocalDirectory")
            End Get
            Set(ByVal Value As String)
                Properties("SPFLocalDirectory").SetValue(Value)
            End Set
        End Property
        ''' <summary>
        ''' Combined with SPFLocalDirectory to form the local path that IsFileExists,
        ''' IsFileReadOnly, DeleteLocalFile and Download use.
        ''' </summary>
        Public Property SPFLocalFileName() As String
            Get
                Return GetPropertyDisplayString("SPFLocalFileName")
            End Get
            Set(ByVal Value As String)
                Properties("SPFLocalFileName").SetValue(Value)
            End Set
        End Property
        ''' <summary>
        ''' Filled with the current machine name by SetFileInfo.
        ''' </summary>
        Public Property SPFLocalHostName() As String
            Get
                Return GetPropertyDisplayString("SPFLocalHostName")
            End Get
            Set(ByVal Value As String)
                Properties("SPFLocalHostName").SetValue(Value)
            End Set
        End Property
        Public Property SPFRemoteFileName() As String
            Get
                Return GetPropertyDisplayString("SPFRemoteFileName")
            End Get
            Set(ByVal Value As String)
                Properties("SPFRemoteFileName").SetValue(Value)
            End Set
        End Property
        Public Property SPFRemoteVaultName() As String
            Get
                Return GetPropertyDisplayString("SPFRemoteVaultName")
            End Get
            Set(ByVal Value As String)
                Properties("SPFRemoteVaultName").SetValue(Value)
            End Set
        End Property
        Public Property SPFIsFileCheckedOut() As String
            Get
                Return GetPropertyDisplayString("SPFIsFileCheckedOut")
            End Get
            Set(ByVal Value As String)
                Properties("SPFIsFileCheckedOut").SetValue(Value)
            End Set
        End Property
        Public Property DynIsLocal() As String
            Get
                Return GetPropertyDisplayString("DynIsLocal")
            End Get
            Set(ByVal Value As String)
                Properties("DynIsLocal").SetValue(Value)
            End Set
        End Property
        Public Property DynIsToBeTransfered() As String
            Get
                Return GetPropertyDisplayString("DynIsToBeTransfered")
            End Get
            Set(ByVal Value As String)
                Properties("DynIsToBeTransfered").SetValue(Value)
            End Set
        End Property
        Public Property DynLocalFileStatus() As String
            Get
                Return GetPropertyDisplayString("DynLocalFileStatus")
            End Get
            Set(ByVal Value As String)
                Properties("DynLocalFileStatus").SetValue(Value)
            End Set
        End Property
        Public Property DynWatermarkTextOnSelectedObj() As String
            Get
                Return GetPropertyDisplayString("DynWatermarkTextOnSelectedObj")
            End Get
            Set(ByVal Value As String)
                Properties("DynWatermarkTextOnSelectedObj").SetValue(Value)
            End Set
        End Property
        Public Property DynLabelTopRightTextOnSelectedObj() As String
            Get
                Return GetPropertyDisplayString("DynLabelTopRightTextOnSelectedObj")
            End Get
            Set(ByVal Value As String)
                Properties("DynLabelTopRightTextOnSelectedObj").SetValue(Value)
            End Set
        End Property
        Public Property DynLabelTopLeftTextOnSelectedObj() As String
            Get
                Return GetPropertyDisplayString("DynLabelTopLeftTextOnSelectedObj")
            End Get
            Set(ByVal Value As String)
                Properties("DynLabelTopLeftTextOnSelectedObj").SetValue(Value)
            End Set
        End Property
        Public Property DynLabelTopCenterTextOnSelectedObj() As String
            Get
                Return GetPropertyDisplayString("DynLabelTopCenterTextOnSelectedObj")
            End Get
            Set(ByVal Value As String)
                Properties("DynLabelTopCenterTextOnSelectedObj").SetValue(Value)
            End Set
        End Property
        Public Property DynLabelBottomRightTextOnSelectedObj() As String
            Get
                Return GetPropertyDisplayString("DynLabelBottomRightTextOnSelectedObj")
            End Get
            Set(ByVal Value As String)
                Properties("DynLabelBottomRightTextOnSelectedObj").SetValue(Value)
            End Set
        End Property
        Public Property DynLabelBottomLeftTextOnSelectedObj() As String
            Get
                Return GetPropertyDisplayString("DynLabelBottomLeftTextOnSelectedObj")
            End Get
            Set(ByVal Value As String)
                Properties("DynLabelBottomLeftTextOnSelectedObj").SetValue(Value)
            End Set
        End Property
        Public Property DynLabelBottomCenterTextOnSelectedObj() As String
            Get
                Return GetPropertyDisplayString("DynLabelBottomCenterTextOnSelectedObj")
            End Get
            Set(ByVal Value As String)
                Properties("DynLabelBottomCenterTextOnSelectedObj").SetValue(Value)
            End Set
        End Property
        Public Property DynUpdatingLocalFile() As String
            Get
                Return GetPropertyDisplayString("DynUpdatingLocalFile")
            End Get
            Set(ByVal Value As String)
                Properties("DynUpdatingLocalFile").SetValue(Value)
            End Set
        End Property
        Public Property DynIsAlreadyCopiedForReference() As String
            Get
                Return GetPropertyDisplayString("DynIsAlreadyCopiedForReference")
            End Get
            Set(ByVal Value As String)
                Properties("DynIsAlreadyCopiedForReference").SetValue(Value)
            End Set
        End Property

        Public Property DynAction() As String
            Get
                Return GetPropertyDisplayString("DynAction")
            End Get
            Set(ByVal Value As String)
                Properties("DynAction").SetValue(Value)
            End Set
        End Property
        Public Property DynFileValidationMsg() As String
            Get
                Return GetPropertyDisplayString("DynFileValidationMsg")
            End Get
            Set(ByVal Value As String)
                Properties("DynFileValidationMsg").SetValue(Value)
            End Set
        End Property

        Public Property DynCheckedOutFiles() As String
            Get
                Return GetPropertyDisplayString("DynCheckedOutFiles")
            End Get
            Set(ByVal Value As String)
                Properties("DynCheckedOutFiles").SetValue(Value)
            End Set
        End Property
        Public Property DynCopiedForRefFiles() As String
            Get
                Return GetPropertyDisplayString("DynCopiedForRefFiles")
            End Get
            Set(ByVal Value As String)
                Properties("DynCopiedForRefFiles").SetValue(Value)
            End Set
        End Property

        Public Property DynFileVaultHost() As String
            Get
                Return GetPropertyDisplayString("DynFileVaultHost")
            End Get
            Set(ByVal Value As String)
                Properties("DynFileVaultHost").SetValue(Value)
            End Set
        End Property
        Public Property DynFileServerHttpScheme() As String
            Get
                Return GetPropertyDisplayString("DynFileServerHttpScheme")
            End Get
            Set(ByVal Value As String)
                Properties("DynFileServerHttpScheme").SetValue(Value)
            End Set
        End Property
        Public Property DynFileServerVirDir() As String
            Get
                Return GetPropertyDisplayString("DynFileServerVirDir")
            End Get
            Set(ByVal Value As String)
                Properties("DynFileServerVirDir").SetValue(Value)
            End Set
        End Property
        ''' <summary>
        ''' The property name and the backing entry differ: URL reads and writes "DynFileURL".
        ''' Download and FileURI both depend on this value.
        ''' </summary>
        Public Property URL() As String
            Get
                Return GetPropertyDisplayString("DynFileURL")
            End Get
            Set(ByVal Value As String)
                Properties("DynFileURL").SetValue(Value)
            End Set
        End Property
        ''' <summary>
        ''' Reading FileURI first means the view-indicator check runs, and may throw, before any
        ''' extension logic. With SPFLocalFileName "part.cgm", the uppercase "PART.CGM" ends with
        ''' ".CGM", so the result is the server URI + "/WebClient/Obnoren2DSmartview.asp?FILE=" +
        ''' the file URI's path + "&amp;TAG=".
        ''' </summary>
        Public ReadOnly Property ViewableURI() As Uri
            Get
                ' Depending on the file type, sets the URL to a different page.
                ' For instance, .AM? files must be viewed in the ActiveX control, so the control's ASP page wrapper is launched to render the file.
                Dim objFileUri As Uri = FileURI
                mstrURL = ""
                ' Uppercasing makes the extension test case-insensitive, so ".am3" and ".AM3" take
                ' the same branch.
                Dim strTempExt As String = SPFLocalFileName.ToUpper()
                If strTempExt.EndsWith(".AM3") Then
                    mstrURL = IObject.SPFSession.SPFConnection.ServerURI.AbsoluteUri & "/WebClient/Obnoren3DBrowser.asp?FILE=" & objFileUri.AbsolutePath & "&TAG="
                ElseIf strTempExt.EndsWith(".CGM") Then
                    mstrURL = IObject.SPFSession.SPFConnection.ServerURI.AbsoluteUri & "/WebClient/Obnoren2DSmartview.asp?FILE=" & objFileUri.AbsolutePath & "&TAG="
                Else
                    ' Any extension other than the two handled above opens the file URL directly.
                    mstrURL = objFileUri.AbsoluteUri
                End If
                strTempExt = Nothing

                ' The assembled string goes through TextUtilities.EscapeString before it is
                ' parsed, so the Uri constructor receives the escaped form.
                Return New Uri(TextUtilities.EscapeString(mstrURL))
            End Get
        End Property

        Public ReadOnly Property FileURI() As Uri
            Get
                ' The view permission comes from the sibling ISPFBusinessFile interface on the
                ' same object, not from this one.
                Dim objISPFBusinessFile As ISPFBusinessFile = IObject.Interfaces("ISPFBusinessFile")
                Dim objViewID As Boolean = objISPFBusinessFile.SPFViewInd
                ' A Boolean's ToString gives "True" or "False", so in practice this throws
                ' SPFException 6100 exactly when SPFViewInd is False.
                If Not (objViewID.ToString() = "1" Or objViewID.ToString().ToUpper() = "TRUE" Or objViewID.ToString() = "+") Then
                    Throw New SPFException(6100)
                End If
                ' Parses the DynFileURL value. A blank or malformed value makes the Uri
                ' constructor throw.
                Return New Uri(URL)
            End Get
        End Property

        ''' <summary>
        ''' Returns whatever SetFileInfo last stored, or Nothing if it was never called.
        ''' </summary>
        Public ReadOnly Property LocalFile() As FileInfo
            Get
                Return mnodFileInfo
            End Get
        End Property

        Public ReadOnly Property SPFIsEditable() As String
            Get
                Return GetPropertyDisplayString("SPFIsEditable")
            End Get
        End Property
        Public Property DynDuplicateDocumentFoundintheStructure() As String
            Get
                Return GetPropertyDisplayString("DynDuplicateDocumentFoundintheStructure")
            End Get
            Set(ByVal Value As String)
                Properties("DynDuplicateDocumentFoundintheStructure").SetValue(Value)
            End Set
        End Property

		''' <summary>
		''' Sends this object's node as a "TransferFilesToViewDir" request, then loads the returned
		''' container into the session so it is available to the caller afterwards.
		''' </summary>
		Public Sub PrepareForView()
			Dim objRequest As ServerRequest = IObject.SPFSession.CreateRequest("TransferFilesToViewDir")
			objRequest.AddQueryElement(IObject.GetObjectsNode)
			objRequest.Execute()
			IObject.SPFSession.InstantiateContainer(objRequest.Response.SelectSingleNode("/Reply/Container"))
		End Sub

        ''' <summary>
        ''' Downloads into the folder recorded in SPFLocalDirectory and keeps the same file name.
        ''' </summary>
        Public Function Download() As String
            Return Download(SPFLocalDirectory)
        End Function

        ''' <summary>
        ''' Uses the TEMP environment variable. If it is not set, the value is Nothing and
        ''' Path.Combine in the overload throws ArgumentNullException.
        ''' </summary>
        Public Function DownloadToTempDir() As String
            Return Download(System.Environment.GetEnvironmentVariable("TEMP"))
        End Function

        ''' <summary>
        ''' The request is executed and its reply container instantiated before URL is read, so the
        ''' download uses the URL as it stands after the server's reply has been loaded. The
        ''' returned path is the target folder joined with SPFLocalFileName, for example "C:\Work"
        ''' and "a.pdf" give "C:\Work\a.pdf".
        ''' </summary>
        Public Function Download(ByVal pstrDownloadDirectory As String) As String
            Dim objRequest As ServerRequest = IObject.SPFSession.CreateRequest("PrepareFilesForDownload")
            objRequest.AddQueryElement(IObject.GetObjectsNode)
            objRequest.Execute()
            IObject.SPFSession.InstantiateContainer(objRequest.Response.SelectSingleNode("/Reply/Container"))
            Dim strLocalFileName As String = Path.Combine(pstrDownloadDirectory, SPFLocalFileName)
            Tracing.Info(TracingTypes.FileHandling, ": Downloading file from " & URL & " to " & strLocalFileName)
            FileUtilities.DownloadFile(URL, strLocalFileName)
            Return strLocalFileName
        End Function

        ''' <summary>
        ''' To upload to FileService running on Server 
        ''' and then copy the file to default Local FileService for the ISPFFile's Vault
        ''' </summary>
        Public Sub UploadToLocalFileService(ByVal pobjVault As IObject)
            ' Database files skip the file service and go through UploadToSPFServer, which posts
            ' to the server's upload page instead.
            If IObject.Interfaces.Contains("ISPFDBFile") Then
                ' Using FileService for upload of DB Files was causing issues with the upload of ASC files and
                ' is only done for requirement of supporting big files.
                ' So using the older methodology of uploading DB Files
                UploadToSPFServer()
            Else
                ' The vault is identified to the server by an "Object" element carrying its OBID
                ' and DomainUID.
                Dim objDoc As New XmlDocument()
                Dim objVaultNode As XmlElement = objDoc.CreateElement("Object")
                objVaultNode.SetAttribute("OBID", pobjVault.OBID)
                objVaultNode.SetAttribute("DomainUID", pobjVault.DomainUID)

                'Getting the directory name of the virtual directory to which the files need to be copied
                'from URL
                Dim objRequest As ServerRequest = IObject.SPFSession.CreateRequest("GetFileServiceDetailsForVault")
                objRequest.AddQueryElement(objVaultNode)
                objRequest.Execute()

                ' The reply must contain both the FileServiceDirectory and FileServiceHTTPScheme
                ' nodes, because their text is read directly.
                Dim strFSDirName As String = objRequest.Response.SelectSingleNode("/Reply/FileServiceDirectory").InnerText
                Dim strFSSvcHttpScheme As String = objRequest.Response.SelectSingleNode("/Reply/FileServiceHTTPScheme").InnerText

                Dim objLocalHostAndRemote As ServerRequest = IObject.SPFSession.CreateRequest("GetLocalHostAndAnyRemoteHost")
                objLocalHostAndRemote.AddQueryElement("OBID", pobjVault.OBID)
                objLocalHostAndRemote.Execute()

                Dim strLocalHostURL As String = strFSSvcHttpScheme & "://" & objLocalHostAndRemote.Response.SelectSingleNode("/Reply/LocalHost").InnerText & "/" & strFSDirName & "/SPFFileService.svc"
                Tracing.Info(TracingTypes.FileHandling, ": Uploading file to local location " & strLocalHostURL)
                ' The local upload runs first. If it throws, the remote upload below is never
                ' attempted.
                UploadFile(strLocalHostURL)
                Tracing.Info(TracingTypes.FileHandling, ": Local File Upload complete.")

                Dim strRemoteHostURL As String
                ' An empty RemoteHost means the vault has no second host, so only the local copy
                ' is made.
                If Not objLocalHostAndRemote.Response.SelectSingleNode("/Reply/RemoteHost").InnerText = "" Then
                    strRemoteHostURL = strFSSvcHttpScheme & "://" & objLocalHostAndRemote.Response.SelectSingleNode("/Reply/RemoteHost").InnerText & "/" & strFSDirName & "/SPFFileService.svc"
                    Tracing.Info(TracingTypes.FileHandling, ": Uploading file to remote location " & strRemoteHostURL)
                    UploadFile(strRemoteHostURL)
                    Tracing.Info(TracingTypes.FileHandling, ": Remote File Upload complete.")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same flow as the vault overload, except that the vault is not passed in.
        ''' GetLocalURLAndAnyRemoteURL resolves it from the attaching object's OBID and DomainUID
        ''' and returns both endpoint URLs.
        ''' </summary>
        Public Sub UploadToLocalFileService(ByVal pstrAttachingObjOBID As String, ByVal pstrAttachingObjDomainUID As String)
            If IObject.Interfaces.Contains("ISPFDBFile") Then
                ' Using FileService for upload of DB Files was causing issues with the upload of ASC files and
                ' is only done for requirement of supporting big files.
                ' So using the older methodology of uploading DB Files
                UploadToSPFServer()
            Else

                Dim strLocalHostURL As String = ""
                Dim strRemoteHostURL As String = ""
                ' The ByRef outputs are filled here. The remote URL comes back as "" when no
                ' remote host exists, which the test below relies on.
                GetLocalURLAndAnyRemoteURL(pstrAttachingObjOBID, pstrAttachingObjDomainUID, strLocalHostURL, strRemoteHostURL)

                Tracing.Info(TracingTypes.FileHandling, ": Uploading file to local location " & strLocalHostURL)
                UploadFile(strLocalHostURL)
                Tracing.Info(TracingTypes.FileHandling, ": Local File Upload complete.")
                If Not strRemoteHostURL = "" Then
                    Tracing.Info(TracingTypes.FileHandling, ": Uploading file to remote location " & strRemoteHostURL)
                    UploadFile(strRemoteHostURL)
                    Tracing.Info(TracingTypes.FileHandling, ": Remote File Upload complete.")
                End If
            End If
        End Sub

		''' <summary>
		''' Must run before any upload, because UploadFile reads LocalFile.FullName. It also records
		''' the file's name, folder and this machine's name in the property bag, which the
		''' path-based helpers then use.
		''' </summary>
		Public Sub SetFileInfo(ByVal pnodFileInfo As FileInfo)
			mnodFileInfo = pnodFileInfo
			SPFLocalFileName = pnodFileInfo.Name
			SPFLocalDirectory = pnodFileInfo.DirectoryName
			SPFLocalHostName = System.Environment.MachineName
		End Sub

		''' <summary>
		''' Builds the page address by plain concatenation onto ServerVirDir, so that value needs
		''' its own trailing separator for the path to join correctly.
		''' </summary>
		Public Sub UploadToSPFServer()
			UploadFile(IObject.SPFSession.SPFConnection.ServerVirDir & "SPF/Utilities/Upload.aspx")
		End Sub

		''' <summary>
		''' Shared by every upload path. It reads the timeout, then hands the session ID, target URL
		''' and local file path to FileUtilities.UploadFile.
		''' </summary>
		Private Sub UploadFile(ByVal pstrURL As String)
			Dim intTimeout As Integer
			Dim objAppSettingsReader As New System.Configuration.AppSettingsReader()
			Try
				' "FileServiceTimeout" is read in seconds and converted to milliseconds, so a
				' setting of 120 gives 120000. A missing or non-integer setting, or a value too
				' large to multiply by 1000 within Integer range, lands in the Catch block.
				intTimeout = CInt(objAppSettingsReader.GetValue("FileServiceTimeout", GetType(Integer)))
				intTimeout = intTimeout * 1000
			Catch e As Exception
				' Fallback of 40000 milliseconds, that is 40 seconds.
				intTimeout = 40000
			End Try
            ' The last argument is True for file-service endpoints and False only when the URL
            ' contains "spf/utilities/upload.aspx", compared case-insensitively. This separates
            ' the UploadToSPFServer path from the file-service ones.
            FileUtilities.UploadFile(GetClass().SPFSession.SessionID.ToString(), pstrURL, LocalFile.FullName, intTimeout, False, String.Empty, Not pstrURL.ToLower().Contains("spf/utilities/upload.aspx"))
        End Sub

        ''' <summary>
        ''' Returns Nothing when the object has no SPFFileComposition relationship at End1.
        ''' Otherwise it returns the End2 of the relationship that GetRel yields.
        ''' </summary>
        Public Function GetDocumentVersion() As IObject
            Dim objISPFDocumentVersion As IObject = Nothing
            If GetClass().IObject.GetEnd1Relationships().GetRels("SPFFileComposition").Count > 0 Then
                objISPFDocumentVersion = GetClass().IObject.GetEnd1Relationships().GetRel("SPFFileComposition").GetEnd2()
            End If
            Return objISPFDocumentVersion
        End Function

        ''' <summary>
        ''' Follows SPFFileFileType from this object's End1 side. Unlike GetDocumentVersion, it does
        ''' not check the relationship count first.
        ''' </summary>
        Public Function GetFileType() As IObject
            Dim objISPFFileType As IObject = Nothing
            objISPFFileType = GetClass().IObject.GetEnd1Relationships().GetRel("SPFFileFileType").GetEnd2()
            Return objISPFFileType
        End Function

        ''' <summary>
        ''' To check whether the given File exists at the given location or not
        ''' </summary>
        Public Function IsFileExists() As Boolean
            Dim bExist As Boolean = True
            ' The path comes from the stored directory and file name properties, not from
            ' LocalFile, so it reflects whatever those properties currently hold.
            Dim strFilePath As String = Path.Combine(SPFLocalDirectory, SPFLocalFileName)
            Dim fileinfo1 As New FileInfo(strFilePath)
            ' FileInfo.Exists also returns False when the path cannot be accessed, so a False
            ' result does not prove the file is absent.
            If fileinfo1.Exists = False Then
                bExist = False
                Tracing.Info(TracingTypes.General, "Could not find the file at the given location, possible that the user doesn't have access to location")
            End If
            Return bExist
        End Function

        ''' <summary>
        ''' To check whether the given File is ReadOnly or not
        ''' </summary>
        Public Function IsFileReadOnly() As Boolean
            Dim strFilePath As String = Path.Combine(SPFLocalDirectory, SPFLocalFileName)
            Dim fileinfo1 As New FileInfo(strFilePath)
            ' Masks out the ReadOnly bit, so files that also carry other attributes (Archive,
            ' Hidden) are still classified by that single flag.
            If (fileinfo1.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' To delete the given file from its location
        ''' </summary>
        Public Sub DeleteLocalFile()
            ' FileInfo.Delete does not throw when the file is already absent, so calling this
            ' twice is harmless.
            Dim strFilePath As String = Path.Combine(SPFLocalDirectory, SPFLocalFileName)
            Dim fileinfo1 As New FileInfo(strFilePath)
            fileinfo1.Delete()
        End Sub

        ''' <summary>
        ''' To delete the given file from its location
        ''' </summary>
        Public Sub DeleteLocalFile(ByVal pstrCheckedOutDirPath As String)
            ' Uses the caller's folder instead of SPFLocalDirectory and keeps the stored file
            ' name.
            Dim strFilePath As String = Path.Combine(pstrCheckedOutDirPath, SPFLocalFileName)
            Dim fileinfo1 As New FileInfo(strFilePath)
            fileinfo1.Delete()
        End Sub

        ''' <summary>
        ''' Returns a Local URL and an optional Remote URL for a given ISPFVault, with respect to the Current Location
        ''' (Fileserver Host) of the ISPFVault attaching object by OBID and DomainUID
        ''' </summary>
        Public Function GetLocalURLAndAnyRemoteURL(ByVal pstrObjOBID As String, ByVal pstrObjDomainUID As String, _
                                                 ByRef rstrLocalURL As String, ByRef rstrRemoteURL As String) As Boolean
            ' Unlike the vault overload of UploadToLocalFileService, the request element here is
            ' named "Criteria" and describes the attaching object, and the server chooses the
            ' vault.
            Dim objDoc As New XmlDocument()
            Dim objGivenObjNode As XmlElement = objDoc.CreateElement("Criteria")

            objGivenObjNode.SetAttribute("OBID", pstrObjOBID)
            objGivenObjNode.SetAttribute("DomainUID", pstrObjDomainUID)

            Dim objServerRequest As ServerRequest = IObject.SPFSession.CreateRequest("GetVaultForNewFile")
            objServerRequest.AddQueryElement(objGivenObjNode)
            objServerRequest.Execute()

            ' An empty VaultOBID means no vault could be chosen, and SPFException 1698 is raised
            ' before either output is assigned.
            If objServerRequest.Response.SelectSingleNode("/Reply/VaultOBID").InnerText = "" Then
                Throw New SPFException(1698)
            Else
                Dim strRelevantVaultOBID As String = objServerRequest.Response.SelectSingleNode("/Reply/VaultOBID").InnerText
                Dim strFSLinkHTTPScheme As String = objServerRequest.Response.SelectSingleNode("/Reply/FileServiceHTTPScheme").InnerText
                Dim strFileServiceDirectory As String = objServerRequest.Response.SelectSingleNode("/Reply/FileServiceDirectory").InnerText

                ' The second request is keyed by the vault OBID that the first reply returned, so
                ' these two calls must stay in this order.
                Dim objLocalHostAndRemote As ServerRequest = IObject.SPFSession.CreateRequest("GetLocalHostAndAnyRemoteHost")
                objLocalHostAndRemote.AddQueryElement("OBID", strRelevantVaultOBID)
                objLocalHostAndRemote.Execute()

                rstrLocalURL = strFSLinkHTTPScheme & "://" & objLocalHostAndRemote.Response.SelectSingleNode("/Reply/LocalHost").InnerText & "/" & _
                               strFileServiceDirectory & "/SPFFileService.svc"

                'Attachment should not happen from any Remote Host Machine, But for future use of this function
                'Remote FileService URL is being returned as output parameter
                If Not objLocalHostAndRemote.Response.SelectSingleNode("/Reply/RemoteHost").InnerText = "" Then
                    rstrRemoteURL = strFSLinkHTTPScheme & "://" & objLocalHostAndRemote.Response.SelectSingleNode("/Reply/RemoteHost").InnerText & "/" & _
                               strFileServiceDirectory & "/SPFFileService.svc"
                Else
                    ' Explicitly cleared so the caller can test for "" even if it passed in a
                    ' non-empty string.
                    rstrRemoteURL = ""
                End If
            End If
            ' Every path that gets here returns True. Failures surface as exceptions, not as
            ' False.
            Return True
        End Function

        ''' <summary>
        ''' Returns all the File Server nodes defined in the system
        ''' </summary>
        Public Function GetListOfAllFileServers(ByRef rstrFileServiceDirectory As String) As SortedList

            ' Keys and values are both the host name, so duplicate host names collapse to one
            ' entry and the list comes out sorted by name.
            Dim objSortedList As New SortedList()
            Dim bOnce As Boolean = True
            'Getting all the vaults available in the system
            Dim objVauIDict As IObjectDictionary = IObject.SPFSession.GetObjectsByName("*", "ISPFVault")

            'Adding all the FileServer Host objects in the given sorted list
            For Each objVaultIndexed As IObject In objVauIDict
                ' Each vault's host is the End2 of its SPFVaultHost relationship.
                Dim objFSIndexed As IObject = objVaultIndexed.GetEnd1Relationships.GetRel("SPFVaultHost").GetEnd2
                If Not (objSortedList.Contains(objFSIndexed.Name)) Then
                    objSortedList.Add(objFSIndexed.Name, objFSIndexed.Name)
                End If

                ' Only the first vault in enumeration order supplies the file-service directory.
                ' With no vaults at all, the ByRef argument keeps the caller's value.
                If bOnce Then
                    'Getting a directory of the file server
                    Dim objDoc As New XmlDocument()
                    Dim objVaultNode As XmlElement = objDoc.CreateElement("Object")
                    objVaultNode.SetAttribute("OBID", objVaultIndexed.OBID)
                    objVaultNode.SetAttribute("DomainUID", objVaultIndexed.DomainUID)

                    'Getting the directory name of the virtual directory to which the files need to be copied
                    'from URL
                    Dim objRequest As ServerRequest = IObject.SPFSession.CreateRequest("GetFileServiceDetailsForVault")
                    objRequest.AddQueryElement(objVaultNode)
                    objRequest.Execute()
                    rstrFileServiceDirectory = objRequest.Response.SelectSingleNode("/Reply/FileServiceDirectory").InnerText
                    bOnce = False
                End If

            Next objVaultIndexed

            Return objSortedList

        End Function

        ''' <summary>
        ''' Returns all the File Server nodes which a User of the current session could use,
        ''' i.e. possible Host and corresponding possible Replicated FSs
        ''' </summary>
        Public Function GetListOfUsersPotentialFileServers(ByRef rstrFileServiceDirectory As String) As SortedList
            ' Keyed by host OBID, so a host shared by several of the user's organizations is kept
            ' once.
            Dim objUserAllOrgList As New SortedList()
            For Each objUserOrgIndexed As IObject In IObject.SPFSession.User.IObject.GetEnd1Relationships.GetRels("SPFUserOrganization").GetEnd2s
                For Each objOrgFSIndexed As IObject In objUserOrgIndexed.GetEnd1Relationships.GetRels("SPFOrganizationFileServerHost").GetEnd2s
                    If Not (objUserAllOrgList.ContainsKey(objOrgFSIndexed.OBID)) Then
                        objUserAllOrgList.Add(objOrgFSIndexed.OBID, objOrgFSIndexed)
                    End If
                Next objOrgFSIndexed
            Next objUserOrgIndexed
            ' The result is keyed and sorted by OBID, unlike GetListOfAllFileServers, which keys
            ' by name.
            Dim objFSList As New SortedList()
            Dim bOnce As Boolean = True
            For Each objFSHostIndexed As IObject In objUserAllOrgList.Values
                If Not (objFSList.ContainsKey(objFSHostIndexed.OBID)) Then
                    objFSList.Add(objFSHostIndexed.OBID, objFSHostIndexed)
                End If

                ' Vaults hosted on this host are the End1 objects of SPFVaultHost relationships
                ' where the host is End2.
                For Each objVaultIndexed As IObject In objFSHostIndexed.GetEnd2Relationships.GetRels("SPFVaultHost").GetEnd1s
                    ' When the vault appears at End2 of SPFVaultIsReplicatedTo, the End1 vault of
                    ' the first such relationship is followed to its own host, and that host is
                    ' added. Further replication relationships are not followed.
                    If (objVaultIndexed.GetEnd2Relationships.GetRels("SPFVaultIsReplicatedTo").Count > 0) Then
                        Dim objFSEnd1 As IObject = objVaultIndexed.GetEnd2Relationships.GetRel("SPFVaultIsReplicatedTo").GetEnd1
                        Dim objFSEnd2 As IObject = objFSEnd1.GetEnd1Relationships.GetRel("SPFVaultHost").GetEnd2
                        If Not (objFSList.ContainsKey(objFSEnd2.OBID)) Then
                            objFSList.Add(objFSEnd2.OBID, objFSEnd2)
                        End If
                    End If
                    ' As in GetListOfAllFileServers, only the first vault visited sets the
                    ' directory output. If no hosts or vaults are found, the caller's value is
                    ' left untouched.
                    If bOnce Then
                        'Getting a directory of the file server
                        Dim objDoc As New XmlDocument()
                        Dim objVaultNode As XmlElement = objDoc.CreateElement("Object")
                        objVaultNode.SetAttribute("OBID", objVaultIndexed.OBID)
                        objVaultNode.SetAttribute("DomainUID", objVaultIndexed.DomainUID)

                        'Getting the directory name of the virtual directory to which the files need to be copied
                        'from URL
                        Dim objRequest As ServerRequest = IObject.SPFSession.CreateRequest("GetFileServiceDetailsForVault")
                        objRequest.AddQueryElement(objVaultNode)
                        objRequest.Execute()
                        rstrFileServiceDirectory = objRequest.Response.SelectSingleNode("/Reply/FileServiceDirectory").InnerText
                        bOnce = False
                    End If

                Next objVaultIndexed
            Next objFSHostIndexed

            Return objFSList
        End Function

        ''' <summary>
		''' Checks whether there is a ISPFArchiveFile attached to this object and the ISPFArchiveFile is marked as Archived
		''' </summary>
		Public Function IsFileArchived() As Boolean
			' Objects without the ISPFArchiveFile interface count as not archived.
			If IObject.Interfaces.Contains("ISPFArchiveFile") Then
				Dim objProp As [Property] = IObject.Interfaces("ISPFArchiveFile").Properties("SPFIsFileArchived")
				Dim strval As String = objProp.ToString()
				' CBool accepts "True"/"False" and numeric strings such as "1" or "0". Any other
				' text throws InvalidCastException.
				Return CBool(strval)
			End If
			Return False
		End Function

        ''' <summary>
        ''' Run the Default 3rd Party Tool Based on Extension For the given file's location.
        ''' </summary>
        Public Sub RunEditor(ByVal pstrLocalFilePath As String)
            ' Process.Start on a file path launches the program associated with its extension.
            Try
                ' trying to open the file
                System.Diagnostics.Process.Start(pstrLocalFilePath)
            Catch ex As Exception
                ' failed, show message including the error
                MessageDialog.Show(16054, New String() {Me.IObject.Name, ex.Message})
            End Try
        End Sub

        ''' <summary>
        ''' Permissions returned by the ValidateMarkupAccess request. Every flag defaults to False
        ''' except AllowViewDrawingLayers, which defaults to True, so a reply without attributes
        ''' still allows viewing drawing layers.
        ''' </summary>
        Public Class MarkupAccess
            Public CreateMarkup As Boolean = False
            Public ViewMarkup As Boolean = False
            Public ModifyMarkup As Boolean = False
            Public DeleteMarkup As Boolean = False
            Public PrintMarkup As Boolean = False
            Public FreezeMarkup As Boolean = False
            Public UnfreezeMarkup As Boolean = False
            Public AllowMarkupPrint As Boolean = False
            Public AllowMarkupPublish As Boolean = False
            Public AllowViewDrawingLayers As Boolean = True
            Public AllowMarkupLabelsEdit As Boolean = False
            Public AllowMarkupWatermarksEdit As Boolean = False

            ''' <summary>
            ''' Attribute names are matched case-sensitively, for example "UnFreeze" but not
            ''' "Unfreeze", and unknown attributes are ignored. A recognised attribute whose value
            ''' fails Boolean.TryParse sets its field to False. For example,
            ''' AllowViewDrawingLayers="yes" overrides the True default with False.
            ''' </summary>
            Public Sub FromXML(ByVal pnodReply As XmlNode)
                For Each objAttribute As XmlAttribute In pnodReply.Attributes
                    Select Case objAttribute.Name
                        Case "Create"
                            Boolean.TryParse(objAttribute.Value.ToString(), CreateMarkup)
                        Case "View"
                            Boolean.TryParse(objAttribute.Value.ToString(), ViewMarkup)
                        Case "Modify"
                            Boolean.TryParse(objAttribute.Value.ToString(), ModifyMarkup)
                        Case "Delete"
                            Boolean.TryParse(objAttribute.Value.ToString(), DeleteMarkup)
                        Case "Print"
                            Boolean.TryParse(objAttribute.Value.ToString(), PrintMarkup)
                        Case "Freeze"
                            Boolean.TryParse(objAttribute.Value.ToString(), FreezeMarkup)
                        Case "UnFreeze"
                            Boolean.TryParse(objAttribute.Value.ToString(), UnfreezeMarkup)
                        Case "AllowViewDrawingLayers"
                            Boolean.TryParse(objAttribute.Value.ToString(), AllowViewDrawingLayers)
                        Case "AllowMarkupPrint"
                            Boolean.TryParse(objAttribute.Value.ToString(), AllowMarkupPrint)
                        Case "AllowMarkupPublish"
                            Boolean.TryParse(objAttribute.Value.ToString(), AllowMarkupPublish)
                        Case "AllowMarkupLabelsEdit"
                            Boolean.TryParse(objAttribute.Value.ToString(), AllowMarkupLabelsEdit)
                        Case "AllowMarkupWatermarksEdit"
                            Boolean.TryParse(objAttribute.Value.ToString(), AllowMarkupWatermarksEdit)
                    End Select
                Next
            End Sub
        End Class

        ''' <summary>
        ''' Checks the Current User has the Minimum Right for this File
        ''' CreateMarkup in ISPFOrganizationFEMBridge
        ''' </summary>
        Public Function ValidateMarkupAccess() As MarkupAccess

            ' The defaults in this instance are returned unchanged when the request reports
            ' failures or the reply has no MarkupAccess node.
            Dim objMarkupAccess As New MarkupAccess()

            Dim objSR As New ServerRequest(IObject.SPFSession, "ValidateMarkupAccess")
            objSR.AddQueryElement(IObject.GetObjectNode())
            objSR.Execute()

            Dim objReplyNode As XmlNode
            If Not objSR.HasFailures Then
                'Creating the Actions
                objReplyNode = objSR.Response.SelectSingleNode("Reply/MarkupAccess")
                If Not objReplyNode Is Nothing Then
                    objMarkupAccess.FromXML(objReplyNode)
                End If
            End If
            Return objMarkupAccess

        End Function

        ''' <summary>
        ''' Checks for Allow Navigation of FEM Documents only
        ''' Otherwise defaults to AllowNavigation to True
        ''' </summary>
        Public Function ValidateAllowNavigation() As Boolean

            Dim bRetVal As Boolean = True

            Dim objSR As New ServerRequest(IObject.SPFSession, "ValidateAllowNavigation")
            objSR.AddQueryElement(IObject.GetObjectNode())
            objSR.Execute()

            If Not objSR.HasFailures Then
                'Parsing AllowNavigation from Response
                Dim bAllow As Boolean = True
                ' Navigation stays allowed unless the reply holds text that parses as False. Both
                ' a failed request and unparseable text leave the result True.
                If Boolean.TryParse(objSR.Response.SelectSingleNode("/Reply/AllowNavigation").InnerText, bAllow) Then
                    bRetVal = bAllow
                Else
                    bRetVal = True
                End If
            End If

            Return bRetVal

        End Function

        ''' <summary>
        ''' Options for creating markup. The owning group is optional by default, and the initial
        ''' group is empty.
        ''' </summary>
        Public Class CreateMarkupOptions
            Public RequireOwningGroup As Boolean = False
            Public InitialOwningGroup As String = ""

            Public Sub FromXML(ByVal pnodReply As XmlNode)
                For Each objAttribute As XmlAttribute In pnodReply.Attributes
                    Select Case objAttribute.Name
                        Case "RequireOwningGroup"
                            ' As in MarkupAccess, an unparseable RequireOwningGroup value sets the
                            ' flag to False.
                            Boolean.TryParse(objAttribute.Value.ToString(), RequireOwningGroup)
                        Case "InitialOwningGroup"
                            ' Stored verbatim, with no validation or trimming.
                            InitialOwningGroup = objAttribute.Value
                    End Select
                Next
            End Sub
        End Class

        ''' <summary>
        ''' Validates the Site Policy regarding a Markup Request
        ''' </summary>
        Public Function GetCreateMarkupOptions() As CreateMarkupOptions

            ' As with ValidateMarkupAccess, a failed request or a missing CreateMarkupOptions node
            ' returns these defaults.
            Dim objCreateMarkupOptions As New CreateMarkupOptions()

            Dim objSR As New ServerRequest(IObject.SPFSession, "GetCreateMarkupOptions")
            objSR.AddQueryElement(IObject.GetObjectNode())
            objSR.Execute()

            Dim objReplyNode As XmlNode
            If Not objSR.HasFailures Then
                'Creating the Actions
                objReplyNode = objSR.Response.SelectSingleNode("Reply/CreateMarkupOptions")
                If Not objReplyNode Is Nothing Then
                    objCreateMarkupOptions.FromXML(objReplyNode)
                End If
            End If
            Return objCreateMarkupOptions

        End Function

    End Class
End Namespace
