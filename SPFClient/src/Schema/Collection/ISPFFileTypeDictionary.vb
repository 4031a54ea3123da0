' Keeps file-type objects in an ObjectDictionary and exposes them as ISPFFileType. Its main job is
' mapping a file extension to its file type, falling back to the "FT_Default" entry, plus
' returning the entries as a sorted list.
Option Strict Off
Option Explicit On

Imports SPF.Client.Schema.Interface

Imports SPF.Client.Administration

Namespace Schema.Collection
    Public Class ISPFFileTypeDictionary
        Inherits ObjectDictionary

#Region " Constructors "
        Public Sub New(ByVal pobjSPFSession As SPFSession)
            MyBase.New(pobjSPFSession)
        End Sub
#End Region

#Region " Default Properties "
        ''' <summary>
        ''' Returns the ISPFFileType interface of the entry with the given UID;
        ''' GetFileTypeForFileExtension uses it for the "FT_Default" fallback.
        ''' </summary>
        Default Overloads ReadOnly Property Item(ByVal uid As String) As ISPFFileType
            Get
                Return CType(MyBase.Item(uid).Interfaces("ISPFFileType"), ISPFFileType)
            End Get
        End Property
#End Region

#Region " Properties "
        Public ReadOnly Property ItemByOBID(ByVal obid As String) As ISPFFileType
            Get
                Return CType(MyBase.ItemByObid(obid).Interfaces("ISPFFileType"), ISPFFileType)
            End Get
        End Property
#End Region

#Region " Public Methods "
        ''' <summary>
        ''' Adds an object to the dictionary.
        ''' </summary>
        Public Overloads Sub Add(ByVal value As ISPFFileType)
            MyBase.Add(value.IObject)
        End Sub

        ''' <summary>
        ''' Scans entries in enumeration order and returns the first whose SPFFileExtension matches
        ''' case-insensitively, with or without a leading dot. For example, "dwg" and ".dwg" both
        ''' match ".DWG". With no match, the entry with UID "FT_Default" is returned.
        ''' </summary>
        Public Function GetFileTypeForFileExtension(ByVal pstrFileExtension As String) As ISPFFileType
            Dim objEnumerator As IObjectEnumerator
            Dim objFileType As ISPFFileType

            GetFileTypeForFileExtension = Nothing

            objEnumerator = Me.GetEnumerator
            Do While objEnumerator.MoveNext
                objFileType = CType(objEnumerator.Value.Interfaces("ISPFFileType"), ISPFFileType)
                If objFileType.SPFFileExtension.ToUpper = pstrFileExtension.ToUpper OrElse objFileType.SPFFileExtension.ToUpper = "." & pstrFileExtension.ToUpper Then
                    GetFileTypeForFileExtension = objFileType
                    Exit Do
                End If
            Loop

            objEnumerator = Nothing

            If GetFileTypeForFileExtension Is Nothing Then
                GetFileTypeForFileExtension = Me.Item("FT_Default")
            End If

        End Function

        ''' <summary>
        ''' Copies the entries into an ArrayList and sorts it with the default comparer, so the
        ''' order comes from the entries' own IComparable implementation.
        ''' </summary>
        Public Function GetSortedList() As ArrayList
            Dim arrSort As ArrayList
            Dim objEnumerator As IObjectEnumerator

            arrSort = New ArrayList
            objEnumerator = Me.GetEnumerator
            Do While objEnumerator.MoveNext
                arrSort.Add(objEnumerator.Value)
            Loop

            objEnumerator = Nothing
            arrSort.Sort()
            Return arrSort

        End Function
#End Region

    End Class
End Namespace
