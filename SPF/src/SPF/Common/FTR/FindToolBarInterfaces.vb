' Plain data holders meant for XmlSerializer. XFTRResponse pairs a key with an optional indexing
' result (XFTRIndexResponse: status and error text) and an optional search result
' (XFTRSearchResponse: an old-collection flag and configuration text). The XML elements come from
' the public properties marked XmlElement, not from the backing fields marked XmlIgnore.
' FTRDataByClassDefByConfig and FTRDataByConfig carry the same four counters (all, yet to index,
' failed, indexed) at two levels: one set per class definition, and one set per configuration in a
' dictionary keyed by string. Nothing here computes or reconciles these values; callers set every
' count.
Namespace SPF.Common.FTR
    ''' <summary>
    ''' ToolbarInterfaces.XFTRResponse Class
    ''' </summary>
    Public Class XFTRResponse

#Region "Private Variables"

        ''' <summary>
        ''' XmlSerializer writes only public members, so the XML holds the three properties below.
        ''' Each element is named after its property: XFTRKey, XFTRIndexedResponse and
        ''' XFTRSearchedResponse.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Private mstrKey As String = Nothing
        ''' <summary>
        ''' Both nested responses start as Nothing, and XmlSerializer leaves out an element whose
        ''' value is Nothing. A response can therefore carry the index part, the search part, both
        ''' or neither.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Private mobjIndexResponse As XFTRIndexResponse = Nothing
        <Xml.Serialization.XmlIgnore()> Private mobjSearchResponse As XFTRSearchResponse = Nothing

#End Region

#Region "Properties"
        ''' <summary>
        ''' XFTRResponse.XFTRKey
        ''' </summary>
        <Xml.Serialization.XmlElement()> _
        Public Property XFTRKey As String
            Get
                Return mstrKey
            End Get
            Set(ByVal value As String)
                mstrKey = value
            End Set
        End Property
        ''' <summary>
        ''' XFTRResponse.XFTRIndexedResponse
        ''' </summary>
        <Xml.Serialization.XmlElement()> _
        Public Property XFTRIndexedResponse As XFTRIndexResponse
            Get
                Return mobjIndexResponse
            End Get
            Set(ByVal value As XFTRIndexResponse)
                mobjIndexResponse = value
            End Set
        End Property
        ''' <summary>
        ''' XFTRResponse.XFTRSearchedResponse
        ''' </summary>
        <Xml.Serialization.XmlElement()> _
        Public Property XFTRSearchedResponse As XFTRSearchResponse
            Get
                Return mobjSearchResponse
            End Get
            Set(ByVal value As XFTRSearchResponse)
                mobjSearchResponse = value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' ToolbarInterfaces.XFTRIndexResponse Class
    ''' </summary>
    Public Class XFTRIndexResponse

#Region "Private Variables"

        ''' <summary>
        ''' Status and error are free text with no values defined here. Both default to Nothing and
        ''' are left out of the XML until set.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Private mstrIndexingStatus As String = Nothing
        <Xml.Serialization.XmlIgnore()> Private mstrErrorMessage As String = Nothing

#End Region

#Region "Type Properties"
        ''' <summary>
        ''' XFTRIndexResponse.XFTRIndexingStatus
        ''' </summary>
        <Xml.Serialization.XmlElement()> _
        Public Property XFTRIndexingStatus() As String
            Get
                Return mstrIndexingStatus
            End Get
            Set(ByVal value As String)
                mstrIndexingStatus = value
            End Set
        End Property
        ''' <summary>
        ''' XFTRIndexResponse.XFTRErrorMessage
        ''' </summary>
        <Xml.Serialization.XmlElement()> _
        Public Property XFTRErrorMessage() As String
            Get
                Return mstrErrorMessage
            End Get
            Set(ByVal value As String)
                mstrErrorMessage = value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' ToolbarInterfaces.XFTRSearchResponse Class
    ''' </summary>
    Public Class XFTRSearchResponse

#Region "Private Variables"

        ''' <summary>
        ''' These defaults differ from the other classes. The flag starts False and the
        ''' configuration starts as String.Empty rather than Nothing, so a new instance writes both
        ''' elements, with XFTRObjectConfig present but empty.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Private mblnIsOldCollection As Boolean = False
        <Xml.Serialization.XmlIgnore()> Private mstrConfiguration As String = String.Empty

#End Region

#Region "Type Properties"
        ''' <summary>
        ''' XFTRSearchResponse.XFTRIsOldCollection
        ''' </summary>
        <Xml.Serialization.XmlElement()> _
        Public Property XFTRIsOldCollection As Boolean
            Get
                Return mblnIsOldCollection
            End Get
            Set(ByVal value As Boolean)
                mblnIsOldCollection = value
            End Set
        End Property
        ''' <summary>
        ''' XFTRSearchResponse.XFTRObjectConfig
        ''' </summary>
        <Xml.Serialization.XmlElement()> _
        Public Property XFTRObjectConfig As String
            Get
                Return mstrConfiguration
            End Get
            Set(ByVal value As String)
                mstrConfiguration = value
            End Set
        End Property

#End Region

    End Class


    ''' <summary>
    ''' Counts for one class definition, identified by UID and description, with a per-configuration
    ''' breakdown. The identity and the dictionary are fixed at construction; only the four totals
    ''' can change afterwards.
    ''' </summary>
    Public Class FTRDataByClassDefByConfig
        Private mstrClassDefUID As String
        Private mstrClassDefDesc As String
        ''' <summary>
        ''' Only the reference to the caller's dictionary is stored, so later changes by the caller
        ''' show through FTRDataByConfigCol. Nothing checks it for Nothing, and its keys are
        ''' whatever strings the caller chose.
        ''' </summary>
        Private mcolFTRDataByConfig As Dictionary(Of String, FTRDataByConfig)

        ''' <summary>
        ''' The class-level totals are separate fields that start at zero. Nothing here sums them
        ''' from the per-configuration entries, so the caller must keep the two levels consistent.
        ''' </summary>
        Private mintAllCount As Integer
        Private mintYetToIndexCount As Integer
        Private mintFailedCount As Integer
        Private mintIndexedCount As Integer

        Public Sub New(ByVal pstrClassDefUID As String, ByVal pstrClassDefDesc As String, ByVal pcolFTRDataByConfig As Dictionary(Of String, FTRDataByConfig))
            mstrClassDefUID = pstrClassDefUID
            mstrClassDefDesc = pstrClassDefDesc
            mcolFTRDataByConfig = pcolFTRDataByConfig
        End Sub

        Public ReadOnly Property ClassDefUID As String
            Get
                Return mstrClassDefUID
            End Get
        End Property

        Public ReadOnly Property ClassDefDesc As String
            Get
                Return mstrClassDefDesc
            End Get
        End Property

        Public ReadOnly Property FTRDataByConfigCol As Dictionary(Of String, FTRDataByConfig)
            Get
                Return mcolFTRDataByConfig
            End Get
        End Property

        Public Property YetToIndexCount As Integer
            Get
                Return mintYetToIndexCount
            End Get
            Set(ByVal value As Integer)
                mintYetToIndexCount = value
            End Set
        End Property

        Public Property AllCount As Integer
            Get
                Return mintAllCount
            End Get
            Set(ByVal value As Integer)
                mintAllCount = value
            End Set
        End Property

        Public Property FailedCount As Integer
            Get
                Return mintFailedCount
            End Get
            Set(ByVal value As Integer)
                mintFailedCount = value
            End Set
        End Property

        Public Property IndexedCount As Integer
            Get
                Return mintIndexedCount
            End Get
            Set(ByVal value As Integer)
                mintIndexedCount = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' One entry of the per-configuration breakdown held in FTRDataByClassDefByConfig's dictionary.
    ''' It has the same four counters, all starting at zero and set freely by callers.
    ''' </summary>
    Public Class FTRDataByConfig

        Private mintYetToIndexCount As Integer
        Private mintAllCount As Integer
        Private mintFailedCount As Integer
        Private mintIndexedCount As Integer

        Public Property YetToIndexCount As Integer
            Get
                Return mintYetToIndexCount
            End Get
            Set(ByVal value As Integer)
                mintYetToIndexCount = value
            End Set
        End Property

        Public Property AllCount As Integer
            Get
                Return mintAllCount
            End Get
            Set(ByVal value As Integer)
                mintAllCount = value
            End Set
        End Property

        Public Property FailedCount As Integer
            Get
                Return mintFailedCount
            End Get
            Set(ByVal value As Integer)
                mintFailedCount = value
            End Set
        End Property

        Public Property IndexedCount As Integer
            Get
                Return mintIndexedCount
            End Get
            Set(ByVal value As Integer)
                mintIndexedCount = value
            End Set
        End Property

    End Class
End Namespace
