Imports System.IO
Imports System.ComponentModel
Imports SPF.Diagnostics
Imports SPF.Client.Resources
Imports SPF.Client.Schema

Namespace Forms

    ''' <summary>
    ''' Holds one large and one small image list, each with its own name-to-index cache. A separate
    ''' extension cache serves file icons.
    ''' </summary>
    Public Class SPFImageList

        Inherits System.ComponentModel.Component

        ''' <summary>
        ''' Adding to the container makes the container dispose this component along with the form.
        ''' </summary>
        Public Sub New(ByVal Container As System.ComponentModel.IContainer)
            MyClass.New()
            Container.Add(Me)
        End Sub

        Public Sub New()
            MyBase.New()

            'This call is required by the Component Designer.
            InitializeComponent()

            mobjLImageList = New InternalImageList(Me)
            mobjSImageList = New InternalImageList(Me)

            Initialise()
        End Sub

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' Both inner lists are disposed and released only inside this branch.
                If Not (components Is Nothing) Then
                    components.Dispose()
                    mobjLImageList.Dispose()
                    mobjLImageList = Nothing
                    mobjSImageList.Dispose()
                    mobjSImageList = Nothing
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

#Region " Component Designer generated code "

        'Required by the Component Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Component Designer
        'It can be modified using the Component Designer.  Do not modify it
        'using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            components = New System.ComponentModel.Container()
        End Sub


#End Region

        Private mobjLImageList As InternalImageList = Nothing
        Private mobjSImageList As InternalImageList = Nothing
        ''' <summary>
        ''' This is both the lookup directory for icons and the folder that downloads are written
        ''' to.
        ''' </summary>
        Private mstrBitmapsMiscDirectory As String = "c:\"
        Private mstrBitmaps16x16Directory As String = "c:\"
        Private mobjSPFConnection As SPF.Client.Administration.SPFConnection = Nothing
        Private mtypFileTypes() As typFileType

        Enum IconSize
            LARGE = 0
            SMALL
        End Enum

#Region " Implementation for SPFConnection property "
        <Category("SmartPlant Foundation")> _
     Public Property SPFConnection() As SPF.Client.Administration.SPFConnection
            Get
                Return mobjSPFConnection
            End Get
            Set(ByVal Value As SPF.Client.Administration.SPFConnection)

                mobjSPFConnection = Value

            End Set
        End Property
#End Region

#Region " Implementation for Images property "
        <Browsable(False)> _
     Default Public Overloads ReadOnly Property Images(ByVal pEnumSize As IconSize) As System.Windows.Forms.ImageList.ImageCollection
            Get
                Dim lobjImageList As InternalImageList

                lobjImageList = GetImageList(pEnumSize)
                Return lobjImageList.Images
            End Get
        End Property

        Public ReadOnly Property ImageList(ByVal penumsize As SPF.Client.Forms.SPFImageList.IconSize) As System.Windows.Forms.ImageList
            Get
                Return GetImageList(penumsize).ImageList
            End Get
        End Property

        Public ReadOnly Property Count(ByVal penumsize As SPF.Client.Forms.SPFImageList.IconSize) As Integer
            Get
                Return GetImageList(penumsize).Count
            End Get
        End Property

#End Region

#Region " Implementation for Bitmaps16x16Directory property "
        <Category("Images")> _
        Public Property Bitmaps16x16Directory() As String
            Get
                Return mstrBitmaps16x16Directory
            End Get
            Set(ByVal Value As String)
                ' For strings, "= Nothing" in Visual Basic is also true for "", so this catches
                ' both null and empty. The next line catches whitespace-only values.
                If Value = Nothing Then Throw New Exception("Inalid property value")
                If Value.Trim = "" Then Throw New Exception("Inalid property value")

                ' The trailing backslash marks the value as a directory for Path.Combine and for
                ' the prefix check in IsInsideBitmapsDirectory. For example, " icons" becomes
                ' "icons\" and is then resolved against the current directory.
                If Value.Trim.EndsWith("\") = False Then
                    Value = Value.Trim & "\"
                End If

                mstrBitmaps16x16Directory = System.IO.Path.GetFullPath(Value)
            End Set
        End Property
#End Region

        Public Sub Initialise()
        End Sub

        Public Sub ValidateDirectories()
            If System.IO.Directory.Exists(Bitmaps16x16Directory) = False Then
                Throw New DirectoryNotFoundException(SPFResources.GetStringWithParameters(17420, New String() {Bitmaps16x16Directory}))
            End If
        End Sub

        Public Function GetImageIndex(ByVal pEnumSize As IconSize, ByVal pstrImageName As String) As Integer

            Return GetImageList(pEnumSize).GetImageIndex(pstrImageName)

        End Function

        ''' <summary>
        ''' This function will extract the associated icon from the file if the file exists. So if it is a Word, then it 
        ''' will get the associated word icon (so does Explorer when viewing in thumbnail). If the file doesnt exist, then
        ''' the function will create a temporary file with the same extension (this is the way it is done in explorer). 
        ''' </summary>
        ''' <param name="pEnumSize"></param>
        ''' <param name="pobjFileInfo"></param>
        ''' <returns></returns>
        ''' <remarks>Also this method will add to the imagelist if it doesnt already exist. If the imagelist doesnt exist then it will update it. The
        ''' method automatically manages the underlying datastructure that holds the imagelist</remarks>
        Public Function GetImageIndex(ByVal pEnumSize As IconSize, ByVal pobjFileInfo As System.IO.FileInfo) As Integer

            Dim lobjFileType As typFileType

            ' Cached entries are matched on extension, ignoring case, and on pEnumSize, so a hit
            ' returns the index stored for that extension in the requested size list.
            If Not mtypFileTypes Is Nothing Then ' Search the file types

                For Each lobjFileType In mtypFileTypes
                    ' Search the extensions
                    If lobjFileType.Ext.ToUpper = pobjFileInfo.Extension.ToUpper() AndAlso lobjFileType.Size = pEnumSize Then
                        Return lobjFileType.ImageIndex
                    End If

                Next
            End If

            'extract the icon from the file. If the file exists then get the icon from the file itself. If not then get 
            'the icon for the same file type. Thereby avoiding a big icon when you select it.
            Dim lobjicon As System.Drawing.Icon
            If pobjFileInfo.Exists Then
                lobjicon = GetIcon(pobjFileInfo.FullName)
            Else
                Dim lstrTempFileName As String
                ' GetTempPath ends with a separator, so plain concatenation gives, for example,
                ' "%TEMP%\Temp.docx" for ".docx". Only the extension matters for picking the
                ' associated icon.
                lstrTempFileName = System.IO.Path.GetTempPath + "Temp" & pobjFileInfo.Extension
                Dim lobjTempFileInfo As System.IO.FileInfo
                lobjTempFileInfo = New System.IO.FileInfo(lstrTempFileName)

                ' An empty file is created just for the extraction and removed afterwards. The
                ' stream must be closed first, because an open handle would make Delete fail. A
                ' file already at that path is reused and left in place.
                If Not lobjTempFileInfo.Exists Then
                    Dim lobjFileStream As FileStream
                    lobjFileStream = lobjTempFileInfo.Create()
                    lobjicon = GetIcon(lobjTempFileInfo.FullName)
                    lobjFileStream.Close() : lobjFileStream = Nothing
                    lobjTempFileInfo.Delete()
                Else
                    lobjicon = GetIcon(lobjTempFileInfo.FullName)
                End If
            End If

            ' The icon is added only to the list for the requested size. The other size list is
            ' not touched.
            Select Case pEnumSize
                Case IconSize.LARGE
                    'TR 97798
                    mobjLImageList.Images.Add(lobjicon)
                Case IconSize.SMALL
                    mobjSImageList.Images.Add(lobjicon)
            End Select
            If Not lobjicon Is Nothing Then lobjicon.Dispose()

            ' Extension was not available
            If mtypFileTypes Is Nothing Then
                ' The array grows by one slot per new extension and size, and the new entry always goes
                ' into the last slot.
                ReDim mtypFileTypes(0)
            Else
                ReDim Preserve mtypFileTypes(mtypFileTypes.Length)
            End If

            lobjFileType = New typFileType()
            With lobjFileType
                .Ext = pobjFileInfo.Extension
                .Filename = pobjFileInfo.FullName
                .Size = pEnumSize

                Select Case pEnumSize
                    Case IconSize.LARGE
                        ' Images.Add appends, so the new icon's index is Count - 1.
                        .ImageIndex = mobjLImageList.Images.Count - 1
                    Case IconSize.SMALL
                        .ImageIndex = mobjSImageList.Images.Count - 1
                End Select
            End With

            mtypFileTypes(mtypFileTypes.Length - 1) = lobjFileType

            Return lobjFileType.ImageIndex

        End Function

        ''' <summary>
        ''' This method will either retrieve the icon as per the dataretrieval standards (which is defined in ClassDefinition table, Iconname column.  The
        ''' method will add to the imagelist if it doesnt already exist. If the imagelist doesnt exist then it will update it. The
        ''' method automatically manages the underlying datastructure that holds the imagelist
        ''' </summary>
        ''' <param name="pEnumSize">Either Large or Small</param>
        ''' <param name="pObject">The object who iconName is to be retrieved.</param>
        ''' <returns></returns>
        Public Function GetImageIndex(ByVal pEnumSize As IconSize, ByVal pObject As SPF.Client.Schema.Interface.IObject) As Integer
            Dim lintIndex As Integer
            'TR 74650 
            'if there is an icon defined in the tableobject record, then use it instead of the iconName defined for its ClassDefinition. 
            ' else use the ClassDefinition's icon "

            ' First try the custom icon for that particular Object
            lintIndex = GetImageList(pEnumSize).GetImageIndex(pObject.IconName)
            ' Index 0 doubles as "no icon", because the inner lookup returns 0 for empty names and
            ' failed retrievals, so an icon that really sits at index 0 falls through to the class
            ' definition icon. The second call below is answered from the cache.
            If lintIndex > 0 Then
                Return GetImageList(pEnumSize).GetImageIndex(pObject.IconName)
            Else
                lintIndex = GetImageList(pEnumSize).GetImageIndex(pObject.ClassDefinitionUID)
                If lintIndex > 0 Then
                    Return lintIndex
                Else
                    Return 0
                End If
            End If
        End Function

        Private Function GetIcon(ByVal Filename As String) As System.Drawing.Icon
            Return System.Drawing.Icon.ExtractAssociatedIcon(Filename)
        End Function

        ''' <summary>
        ''' Only LARGE and SMALL are handled. Any other value returns Nothing, and callers then fail
        ''' when they dereference it.
        ''' </summary>
        Private Function GetImageList(ByVal pEnumSize As IconSize) As InternalImageList
            Select Case pEnumSize
                Case IconSize.LARGE
                    Return mobjLImageList
                Case IconSize.SMALL
                    Return mobjSImageList
            End Select
        End Function

        ''' <summary>
        ''' The cache entry stored in each list's hashtable, keyed by the image name.
        ''' </summary>
        Private Structure SPFTypImageList
            Public Name As String
            Public ImageIndex As Integer
        End Structure

        Protected Class InternalImageList

            Implements IDisposable

            Private mobjImageList As System.Windows.Forms.ImageList
            Private mcolImageHashTable As Hashtable
            Private mobjSPFImageList As SPFImageList

            ''' <summary>
            ''' Keeps the owner so the list can read the owner's bitmaps directory and connection.
            ''' </summary>
            Public Sub New(ByRef pobjSPFImageList As SPFImageList)
                mobjSPFImageList = pobjSPFImageList
                mcolImageHashTable = New Hashtable
                mobjImageList = New System.Windows.Forms.ImageList
            End Sub

            Public ReadOnly Property Images() As System.Windows.Forms.ImageList.ImageCollection
                Get
                    Return mobjImageList.Images
                End Get
            End Property

            Public ReadOnly Property ImageList() As System.Windows.Forms.ImageList
                Get
                    Return mobjImageList
                End Get
            End Property

            Public ReadOnly Property Count() As Integer
                Get
                    Return mobjImageList.Images.Count
                End Get
            End Property

            Public ReadOnly Property ParentImageList() As SPFImageList
                Get
                    Return mobjSPFImageList
                End Get
            End Property

            ''' <summary>
            ''' This method will add the image to the imagelist. If the image file cannot be
            '''     found at the specified location then it is download it from the server. Silently returns if the image is unavailable on the server
            '''     or the web request fails for any reason
            ''' </summary>
            ''' <param name="pstrImageName"></param>
            ''' <returns></returns>  
            Private Function RetrieveImageThenAddToImageList(ByVal pstrImageName As String) As Integer
                Dim lblnGetImageFromServer As Boolean = True
                Dim str As String
                Dim strImagePath As String = System.IO.Path.Combine(ParentImageList.Bitmaps16x16Directory, pstrImageName & ".gif")
                Tracing.Verbose(TracingTypes.COMMON_WIN_UI, ": SPFCommonWinUI.SPFImageList.RetrieveImageThenAddToImageList.1 - Image path " & strImagePath)
                ' Rejects names that resolve outside the bitmaps directory, such as "..\x" or a
                ' rooted path, which Path.Combine would return unchanged. This runs before any
                ' download, so the server is never asked to write outside that directory.
                If Not IsInsideBitmapsDirectory(strImagePath) Then
                    Tracing.Info(TracingTypes.COMMON_WIN_UI, ": SPFCommonWinUI.SPFImageList.RetrieveImageThenAddToImageList.1 - Image file is not valid: " & pstrImageName)
                    Return 0
                End If
                If Not IO.File.Exists(strImagePath) Then
                    ' Oh dear we dont seem to have the file 
                    ' Download it from the server
                    If ParentImageList.SPFConnection.Servers.SelectedServer Is Nothing Then Return 0

                    str = ParentImageList.SPFConnection.Servers.SelectedServer.ConnectionType & "://" & ParentImageList.SPFConnection.Servers.SelectedServer.WebHost & "/" & ParentImageList.SPFConnection.Servers.SelectedServer.WebDirectory
                    Dim lstrImage As String
                    lstrImage = str & "/" & "Icons" & "/" & pstrImageName & ".gif"
                    Dim newWebClient As System.Net.WebClient
                    Try
                        newWebClient = New System.Net.WebClient
                        strImagePath = System.IO.Path.Combine(ParentImageList.Bitmaps16x16Directory, pstrImageName & ".gif")
                        newWebClient.Credentials = System.Net.CredentialCache.DefaultCredentials
                        newWebClient.DownloadFile(lstrImage, strImagePath)
                    Catch exNetwork As System.Net.WebException
                        ' May not be optimal to allow the program to proceed if the call has failed 
                        ' Given that this is a light weight method of adding an icon - on a best effort basis
                        ' For the time being
                        Return 0
                    Finally
                        If Not newWebClient Is Nothing Then newWebClient.Dispose()
                        newWebClient = Nothing
                    End Try
                End If
                Dim lintAddedIndex As Integer = 0
                If System.IO.File.Exists(strImagePath) Then
                    Try
                        With New System.IO.FileInfo(strImagePath)
                            ' A zero-length file is skipped rather than loaded.
                            If .Length > 0 Then
                                mobjImageList.Images.Add(System.Drawing.Image.FromFile(strImagePath))
                                lintAddedIndex = mobjImageList.Images.Count - 1
                            Else
                                ' The file may be corrupt - no sense in throwing the exceptio
                                Tracing.Info(TracingTypes.COMMON_WIN_UI, ": SPFCommonWinUI.SPFImageList.RetrieveImageThenAddToImageList.1 - Image file is not valid: " & pstrImageName)
                            End If
                        End With
                    Catch ex As System.OutOfMemoryException
                        ' The file may be corrupt - no sense in throwing the exceptio
                        Tracing.Info(TracingTypes.COMMON_WIN_UI, ": SPFCommonWinUI.SPFImageList.RetrieveImageThenAddToImageList.1 - Image file is not valid: " & pstrImageName)
                    End Try
                Else
                    Tracing.Info(TracingTypes.COMMON_WIN_UI, ": SPFCommonWinUI.SPFImageList.RetrieveImageThenAddToImageList.1 - Image file not found " & pstrImageName)
                End If
                Return lintAddedIndex
            End Function

            Private Function IsInsideBitmapsDirectory(ByVal pstrPath As String) As Boolean
                Dim lstrBase As String = System.IO.Path.GetFullPath(ParentImageList.Bitmaps16x16Directory)
                If Not lstrBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                    lstrBase &= System.IO.Path.DirectorySeparatorChar
                End If
                ' The trailing separator stops "C:\icons2\a.gif" from matching a base of
                ' "C:\icons". The comparison ignores case, as Windows paths do.
                Return System.IO.Path.GetFullPath(pstrPath).StartsWith(lstrBase, System.StringComparison.OrdinalIgnoreCase)
            End Function

            ''' <summary>
            ''' This function will return the image index. It will load the image if its unavailable or it will add the image 
            ''' to the imagelist if its unavailable
            ''' </summary>
            ''' <param name="pstrImageName"></param>
            ''' <returns></returns>
            Public Function GetImageIndex(ByVal pstrImageName As String) As Integer
                ' Or evaluates both sides. For strings, = "" is already true for Nothing, so empty
                ' and null names both map to 0 and are not cached.
                If pstrImageName = "" Or pstrImageName = Nothing Then Return 0
                ' Whatever index comes back is cached under this name, including the 0 returned
                ' when the file is outside the directory, no server is selected or the download
                ' fails, so a name that failed once is not retried for the lifetime of this list.
                ' Hashtable keys are case-sensitive here, so "Pump" and "pump" are separate
                ' entries.
                If mcolImageHashTable.Item(pstrImageName) Is Nothing Then
                    ' We need to add it 
                    Tracing.Verbose(TracingTypes.COMMON_WIN_UI, ": SPFCommonWinUI.SPFImageList.GetImageIndex.1 - Not in imagelist " & pstrImageName)
                    Dim lintIndex As Integer
                    lintIndex = Me.RetrieveImageThenAddToImageList(pstrImageName)

                    Dim lobImageIndex As SPFTypImageList
                    With lobImageIndex
                        .Name = pstrImageName
                        .ImageIndex = lintIndex
                    End With

                    mcolImageHashTable.Add(pstrImageName, lobImageIndex)
                    Return lobImageIndex.ImageIndex
                Else
                    Tracing.Verbose(TracingTypes.COMMON_WIN_UI, ": SPFCommonWinUI.SPFImageList.GetImageIndex.1 - In the imagelist " & pstrImageName)
                    ' Already exists in the collection
                    Dim lobjtmpImageIndex As SPFTypImageList
                    lobjtmpImageIndex = CType(mcolImageHashTable.Item(pstrImageName), SPFTypImageList)

                    Return lobjtmpImageIndex.ImageIndex
                End If
            End Function

            ''' <summary>
            ''' A second call does nothing, because disposedValue is set after the first call.
            ''' </summary>
            Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
                If Me.disposedValue = False Then
                    If disposing Then
                        mcolImageHashTable.Clear()
                        mcolImageHashTable = Nothing
                        mobjImageList.Dispose()
                        mobjImageList = Nothing
                    End If
                End If
                Me.disposedValue = True
            End Sub
#Region " IDisposable Support "
            Dim disposedValue As Boolean ' To detect redundant calls
            Public Overloads Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

#End Region
        End Class

        Private Structure typFileType
            Public Ext As String
            Public Filename As String
            Public ImageIndex As Integer
            Public Size As IconSize
        End Structure

    End Class

End Namespace
