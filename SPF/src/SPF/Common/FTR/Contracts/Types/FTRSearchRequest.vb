Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.Serialization
Imports SPF.Common.FTR.Contracts.Types

Namespace SPF.Common.FTR.Contracts.Types
    ''' <summary>
    ''' The class that contains the parameters for Text Refiner searching. 
    ''' </summary>
    <DataContract()> _
    Public Class FTRSearchRequest

#Region "Private Variables"
        Private mobjFTROptions As FTROptions
        ''' <summary>
        ''' ItemsToSkip and ItemsToRead are not set in the constructor; as Long fields they start at
        ''' 0.
        ''' </summary>
        Private mintMaxQueryLimit As Integer
        'Determines if both properties and content or just properties are to be searched for
        Private mintSearchPropertiesAndContent As Integer
        Private mobjSearchCriteria As String
        Private mstrClassdef As String
        Private mstrClassification As String
        Private mstrConfig As String
        Private mstrSearchFileType As String
        Private mobjHostDetails As List(Of FTRHostDetails)
        Private mintCountOfItemsToSkip As Long
        Private mintCountOfItemsToRead As Long
#End Region

        Public Sub New()
            mobjFTROptions = Nothing
            ' Assigning Nothing to an Integer stores 0 in Visual Basic, so both values start at 0.
            mintMaxQueryLimit = Nothing
            mintSearchPropertiesAndContent = Nothing
            mobjSearchCriteria = Nothing
            mstrClassdef = Nothing
            mstrClassification = Nothing
            mstrConfig = Nothing
            mstrSearchFileType = Nothing
            mobjHostDetails = Nothing
        End Sub

        ''' <summary>
        ''' The number of items to read from the total result set.
        ''' </summary>
        ''' <value>Long</value>
        ''' <remarks>
        ''' This count should be equal to number of records on the page for Pagination logic to work.
        ''' </remarks>
        <DataMember()> _
        Public Property ItemsToRead() As Long
            Get
                ' Paging example with pages of 20: page n needs ItemsToSkip = (n - 1) × 20, so
                ' page 6 skips 100 and reads items 101 to 120.
                Return mintCountOfItemsToRead
            End Get
            Set(pintItemsToRead As Long)
                mintCountOfItemsToRead = pintItemsToRead
            End Set
        End Property

        ''' <summary>
        ''' The starting point from where the total result set needs to be read .
        ''' </summary>
        ''' <value>Long</value>
        <DataMember()> _
        Public Property ItemsToSkip() As Long
            Get
                Return mintCountOfItemsToSkip
            End Get
            Set(pintItemsToSkip As Long)
                ' Both counts are Long and unchecked; negative or zero values are accepted here.
                mintCountOfItemsToSkip = pintItemsToSkip
            End Set
        End Property

        ''' <summary>
        ''' The FTR Options property.
        ''' </summary>
        ''' <value>FTROptions</value>
        <DataMember()> _
        Public Property FTROptions() As FTROptions
            Get
                Return mobjFTROptions
            End Get
            Set(ByVal pobjFTROptions As FTROptions)
                mobjFTROptions = pobjFTROptions
            End Set
        End Property

        ''' <summary>
        ''' The property used to the get or set maximum number of items returned in a query.
        ''' </summary>
        <DataMember()> _
        Public Property FTRSearchMaxQueryLimit() As Integer
            Get
                ' Integer, while the paging counts are Long; this class does not relate the limit
                ' to ItemsToRead.
                Return mintMaxQueryLimit
            End Get
            Set(ByVal pintMaxQueryLimit As Integer)
                mintMaxQueryLimit = pintMaxQueryLimit
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set to search properties and content or just properties.
        ''' </summary>
        <DataMember()> _
        Public Property FTRSearchPropertiesAndContent() As Integer
            Get
                ' An Integer code rather than a Boolean; only the default 0 follows from this
                ' class, which defines no meaning for other values.
                Return mintSearchPropertiesAndContent
            End Get
            Set(ByVal pintSearchPropertiesAndContent As Integer)
                mintSearchPropertiesAndContent = pintSearchPropertiesAndContent
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set string to use for search criteria.
        ''' </summary>
        <DataMember()> _
        Public Property SearchCriteria() As String
            Get
                Return mobjSearchCriteria
            End Get
            Set(ByVal pobjSearchCriteria As String)
                mobjSearchCriteria = pobjSearchCriteria
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set classdef property to use for search criteria.
        ''' </summary>
        <DataMember()> _
        Public Property FTRClassdef() As String
            Get
                Return mstrClassdef
            End Get
            Set(ByVal pstrClassdef As String)
                mstrClassdef = pstrClassdef
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set config property to use for search criteria.
        ''' </summary>
        <DataMember()> _
        Public Property Config() As String
            Get
                Return mstrConfig
            End Get
            Set(ByVal pstrConfig As String)
                mstrConfig = pstrConfig
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set the ftr host details to use for search criteria.
        ''' </summary>
        <DataMember()> _
        Public Property HostDetails() As List(Of FTRHostDetails)
            Get
                ' May be Nothing or hold several hosts; the list is stored by reference, not
                ' copied.
                Return mobjHostDetails
            End Get
            Set(ByVal objHostDetails As List(Of FTRHostDetails))
                mobjHostDetails = objHostDetails
            End Set
        End Property

        ''' <summary>
        ''' The copy shares FTROptions and the HostDetails list with the original, but gets its own
        ''' paging counts and limits, so ItemsToSkip can change on the copy without touching the
        ''' source.
        ''' </summary>
        Public Function ShallowCopy() As FTRSearchRequest
            Return DirectCast(Me.MemberwiseClone(), FTRSearchRequest)
        End Function

    End Class
End Namespace
