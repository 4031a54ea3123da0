' Exposes a composition object's attached files by following its SPFFileComposition relationships,
' where the composition sits at end 2 and each file at end 1. Both GetAllFiles overloads build a
' fresh ISPFFileDictionary on the same session. ValidateNewFilesDontExistAlready relies on the
' parameterless overload to compare the names of files about to be attached against those already
' present.
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Namespace Schema.Interface
    '''<summary>
    ''' ISPFFileComposition
    '''</summary>
    Public Class ISPFFileComposition
        Inherits InterfaceBase

        Public Sub New(pobjParent As ClassBase)
            MyBase.New("ISPFFileComposition", pobjParent)
        End Sub

        ''' <summary>
        ''' InitializeProperties
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub OnInitialiseProperties()

        End Sub

        ''' <summary>
        ''' Gets the ISPFDynamicMessage.DynDuplicateDocumentFoundintheStructure property value scoped By Object Level Value
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property DynDuplicateDocumentFoundintheStructure As String
            Get
                Return GetPropertyDisplayString("DynDuplicateDocumentFoundintheStructure")
            End Get
            Set(value As String)
                Me.Properties("DynDuplicateDocumentFoundintheStructure").SetValue(value)
            End Set
        End Property


        ''' <summary>
        ''' ISPFFileDictionary for get all files related to this composition
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetAllFiles() As ISPFFileDictionary
            Dim lobjFiles As New ISPFFileDictionary(Me.IObject.SPFSession)
            ' Reaches the relationships through GetClass().IObject rather than Me.IObject, and
            ' adds every end-1 object with no hidden-file filtering.
            lobjFiles.AddRange(Me.GetClass.IObject.GetEnd2Relationships.GetRels("SPFFileComposition").GetEnd1s)
            Return lobjFiles
        End Function


        Public Function GetAllFiles(ByVal pblnIncludeHiddenFiles As Boolean) As ISPFFileDictionary
            Dim lobjFiles As New ISPFFileDictionary(Me.IObject.SPFSession)
            Dim lobjFileIObj As IObject
            ' A file is dropped only when it carries ISPFBusinessFile and that interface reports
            ' IsHiddenFile as True. Files without that interface are always kept, and every file
            ' is kept when pblnIncludeHiddenFiles is True.
            For Each lobjFileIObj In Me.IObject.GetEnd2Relationships.GetRels("SPFFileComposition").GetEnd1s
                If pblnIncludeHiddenFiles Then
                    lobjFiles.Add(lobjFileIObj)
                Else
                    If lobjFileIObj.Interfaces.Contains("ISPFBusinessFile") Then
                        Dim objBusinessFile As ISPFBusinessFile = lobjFileIObj.Interfaces("ISPFBusinessFile")
                        If objBusinessFile.IsHiddenFile = False Then
                            lobjFiles.Add(lobjFileIObj)
                        End If
                    Else
                        lobjFiles.Add(lobjFileIObj)
                    End If

                End If

            Next
            Return lobjFiles
        End Function


        ''' <summary>
        ''' Validate that we dont have any files with the same name already in the composition
        ''' </summary>
        ''' <param name="parrFileNames"></param>
        ''' <remarks></remarks>
        Public Sub ValidateNewFilesDontExistAlready(parrFileNames As String())
            ' The parameterless overload does no filtering, so a name clash with a hidden file
            ' also throws.
            Dim lobjExistingFiles As ISPFFileDictionary = Me.GetAllFiles()
            For Each lobjFileIObj In lobjExistingFiles

                Dim lobjFile As ISPFFile = lobjFileIObj.Interfaces("ISPFFile")
                For Each lstrFileName As String In parrFileNames
                    ' Only the name part of each incoming path is compared, and the comparison
                    ' ignores case. For example, C:\work\Pump.DOC matches an existing local name
                    ' pump.doc and throws on the first such hit. An empty array, or a composition
                    ' with no files, passes without error.
                    Dim lstrExistingFileName As String = System.IO.Path.GetFileName(lstrFileName)
                    If String.Compare(lstrExistingFileName, lobjFile.SPFLocalFileName, True) = 0 Then
                        Throw New Exception("The file with name " + lstrExistingFileName + " already attached")
                    End If
                Next
            Next
        End Sub

    End Class
End Namespace
