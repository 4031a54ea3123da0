Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.Serialization

Namespace SPF.Common.FTR.Contracts.Types
    ''' <summary>
    ''' The class that contains the FTR File Information. 
    ''' </summary>
    <DataContract()> _
    Public Class FTRFileInfo
#Region "Private Variables"
        Private mstrFilterName As String
        Private mstrFilePath As String
        Private mobjHostDetails As FTRHostDetails
        Private mstrDocVersionOBIDDomainUID As String
#End Region
        ''' <summary>
        ''' mstrDocVersionOBIDDomainUID is not set here but starts as Nothing anyway, the default
        ''' for a String field.
        ''' </summary>
        Public Sub New()
            mstrFilterName = Nothing
            mstrFilePath = Nothing
            mobjHostDetails = Nothing
        End Sub
        ''' <summary>
        ''' The property used to get or set the file extension
        ''' </summary>
        <DataMember()> _
        Public Property FTRFilterName() As String
            Get
                Return mstrFilterName
            End Get
            Set(ByVal pstrFilterName As String)
                ' Stored as given; nothing ties this value to the extension of FTRFilePath.
                mstrFilterName = pstrFilterName
            End Set
        End Property
        ''' <summary>
        ''' The property used to get or set the file path
        ''' </summary>
        <DataMember()> _
        Public Property FTRFilePath() As String
            Get
                Return mstrFilePath
            End Get
            Set(ByVal pstrFilePath As String)
                mstrFilePath = pstrFilePath
            End Set
        End Property
        ''' <summary>
        ''' The property used to get or set the host information container
        ''' </summary>
        <DataMember()> _
        Public Property FTRHostInfo() As FTRHostDetails
            Get
                ' This holds a reference, so one FTRHostDetails assigned to several file infos is
                ' shared, and a change through one shows in all.
                Return mobjHostDetails
            End Get
            Set(ByVal pobjHostInfo As FTRHostDetails)
                mobjHostDetails = pobjHostInfo
            End Set
        End Property
        ''' <summary>
        ''' The property used to get or set the DocVersionOBIDDomainUID.
        ''' OBID of the file object in the format DocVersionOBID-DomainUID.
        ''' </summary>
        <DataMember()> _
        Public Property DocVersionOBIDDomainUID() As String
            Get
                Return mstrDocVersionOBIDDomainUID
            End Get
            Set(pstrDocVersionOBIDDomainUID As String)
                ' The combined format is neither checked nor split here; a malformed value passes
                ' through unchanged.
                mstrDocVersionOBIDDomainUID = pstrDocVersionOBIDDomainUID
            End Set
        End Property
    End Class
End Namespace
