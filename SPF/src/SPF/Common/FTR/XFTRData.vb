Namespace SPF.Common.FTR
    ''' <summary>
    ''' Root of the XML exchanged for indexing and search: configuration, the requested action, the
    ''' responses, an error number and a query-limit flag. XmlSerializer needs the public
    ''' parameterless constructor in this and every class below; removing it breaks reading.
    ''' </summary>
    Public Class XFTRData

#Region "Private Variables"
		''' <summary>
		''' XmlSerializer reads and writes only public members, so these private fields are never
		''' serialized directly; the XML comes from the public properties.
		''' </summary>
		<System.Xml.Serialization.XmlIgnore()> _
		Private mobjFTRConfig As XFTRConfiguration
		<System.Xml.Serialization.XmlIgnore()> _
		Private mobjFTRAction As XFTRAction
		<System.Xml.Serialization.XmlIgnore()> _
		Private mobjErrorNumber As Long
		<System.Xml.Serialization.XmlIgnore()> _
		Private mobjXFTRResponse As List(Of XFTRResponse)
		<System.Xml.Serialization.XmlIgnore()> _
		Private mblnExceededQueryLimit As Boolean
#End Region

#Region "Public Functions"
		''' <summary>
		''' This method contains the constructor
		''' </summary>
		Public Sub New()
			mobjFTRConfig = Nothing
			mobjFTRAction = Nothing
			' Assigning Nothing to a Long stores 0 and to a Boolean stores False, so a new
			' instance reports error number 0 and no exceeded limit.
			mobjErrorNumber = Nothing
			mobjXFTRResponse = Nothing
			mblnExceededQueryLimit = Nothing
		End Sub
#End Region

#Region "Properties"
		''' <summary>
		''' This property contains the XFTRConfiguration information.
		''' </summary>
		''' <value>None.</value>
		''' <returns>XFTRConfiguration.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRConfig() As XFTRConfiguration
			Get
				' With no name given, XmlElement uses the property name, so each element is named
				' after its property; renaming a property changes the XML and stops documents
				' written before from reading back.
				Return mobjFTRConfig
			End Get
			Set(ByVal pobjXFTRConfig As XFTRConfiguration)
				mobjFTRConfig = pobjXFTRConfig
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRAction with the items and the action.
		''' </summary>
		''' <value>None.</value>
		''' <returns>XFTRAction.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRItemsAndAction() As XFTRAction
			Get
				Return mobjFTRAction
			End Get
			Set(ByVal pobjXFTRItems As XFTRAction)
				mobjFTRAction = pobjXFTRItems
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRErrorCode number.
		''' </summary>
		''' <value>None.</value>
		''' <returns>Long.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRErrorNumber() As Long
			Get
				' Value types are always written, so a default instance still emits an
				' XFTRErrorNumber element holding 0.
				Return mobjErrorNumber
			End Get
			Set(ByVal plngResponse As Long)
				mobjErrorNumber = plngResponse
			End Set
		End Property

		''' <summary>
		''' This property contains the list of XFTRResponse items.
		''' </summary>
		''' <value>None.</value>
		''' <returns>List of XFTRResponse.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRResponse() As List(Of XFTRResponse)
			Get
				' XmlElement on a list writes its items as repeated sibling elements with no
				' wrapper: two responses become two XFTRResponse elements directly under the
				' XFTRData element. A Nothing list writes no elements.
				Return mobjXFTRResponse
			End Get
			Set(ByVal plngResponse As List(Of XFTRResponse))
				mobjXFTRResponse = plngResponse
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRQueryLimitExceeded flag.
		''' </summary>
		''' <value>None.</value>
		''' <returns>Boolean.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRQueryLimitExceeded() As Boolean
			Get
				' Written as lowercase true or false, as XML Schema booleans require.
				Return mblnExceededQueryLimit
			End Get
			Set(ByVal pblnExceeded As Boolean)
				mblnExceededQueryLimit = pblnExceeded
			End Set
		End Property
#End Region
	End Class

	''' <summary>
	''' Every setting here is a String, including flags and lists, so each value is free text and is
	''' interpreted by whatever reads it.
	''' </summary>
	Public Class XFTRConfiguration

#Region "Private Variables"
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRLocaleList As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRCharCode As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRANDToken As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRCollectionName As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRIndexingType As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRORToken As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRNOTToken As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRAttrLocale As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRSSDriverName As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRRewindIndexLogFlag As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRDocLocale As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRTermGen As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRRelevanceMethod As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRServiceVirtualDirectory As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRMainServer As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRServers As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrFTRStopProperties As String
#End Region

#Region "Public Functions"
		''' <summary>
		''' This method contains the constructor
		''' </summary>
		Public Sub New()
			' All settings start as Nothing; a Nothing string property writes no element, so unset
			' settings are absent from the XML.
			mstrFTRLocaleList = Nothing
			mstrFTRCharCode = Nothing
			mstrFTRANDToken = Nothing
			mstrFTRCollectionName = Nothing
			mstrFTRIndexingType = Nothing
			mstrFTRORToken = Nothing
			mstrFTRNOTToken = Nothing
			mstrFTRAttrLocale = Nothing
			mstrFTRSSDriverName = Nothing
			mstrFTRRewindIndexLogFlag = Nothing
			mstrFTRDocLocale = Nothing
			mstrFTRTermGen = Nothing
			mstrFTRRelevanceMethod = Nothing
			mstrFTRServiceVirtualDirectory = Nothing
			mstrFTRMainServer = Nothing
			mstrFTRServers = Nothing
			mstrFTRStopProperties = Nothing
		End Sub
#End Region

#Region "Properties"
		''' <summary>
		''' This property contains the XFTRLocaleList.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRLocaleList() As String
			Get
				' One string for the whole list; no separator is defined or checked here.
				Return mstrFTRLocaleList
			End Get
			Set(ByVal pstrFTRLocaleList As String)
				mstrFTRLocaleList = pstrFTRLocaleList
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRCharCode.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRCharCode() As String
			Get
				Return mstrFTRCharCode
			End Get
			Set(ByVal pstrFTRCharCode As String)
				mstrFTRCharCode = pstrFTRCharCode
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRANDToken.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRANDToken() As String
			Get
				Return mstrFTRANDToken
			End Get
			Set(ByVal pstrFTRANDToken As String)
				mstrFTRANDToken = pstrFTRANDToken
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRCollectionName.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRCollectionName() As String
			Get
				Return mstrFTRCollectionName
			End Get
			Set(ByVal pstrFTRCollectionName As String)
				mstrFTRCollectionName = pstrFTRCollectionName
			End Set
		End Property

		''' <summary>
		''' This property contains the xftrIndexing Type.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRIndexingType() As String
			Get
				Return mstrFTRIndexingType
			End Get
			Set(ByVal pstrFTRIndexingType As String)
				mstrFTRIndexingType = pstrFTRIndexingType
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRORToken.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRORToken() As String
			Get
				Return mstrFTRORToken
			End Get
			Set(ByVal pstrFTRORToken As String)
				mstrFTRORToken = pstrFTRORToken
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRNotToken.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRNOTToken() As String
			Get
				Return mstrFTRNOTToken
			End Get
			Set(ByVal pstrFTRNOTToken As String)
				mstrFTRNOTToken = pstrFTRNOTToken
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRAttrLocale.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRAttrLocale() As String
			Get
				Return mstrFTRAttrLocale
			End Get
			Set(ByVal pstrFTRAttrLocale As String)
				mstrFTRAttrLocale = pstrFTRAttrLocale
			End Set
		End Property

		''' <summary>
		''' This property contains the FTRSSDriverName.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRSSDriverName() As String
			Get
				Return mstrFTRSSDriverName
			End Get
			Set(ByVal pstrFTRSSDriverName As String)
				mstrFTRSSDriverName = pstrFTRSSDriverName
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRRewindIndexLogFlag.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRRewindIndexLogFlag() As String
			Get
				' A flag kept as a String, so any text is accepted; no true or false parsing
				' happens here.
				Return mstrFTRRewindIndexLogFlag
			End Get
			Set(ByVal pstrFTRRewindIndexLogFlag As String)
				mstrFTRRewindIndexLogFlag = pstrFTRRewindIndexLogFlag
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRDocLocale.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRDocLocale() As String
			Get
				Return mstrFTRDocLocale
			End Get
			Set(ByVal pstrFTRDocLocale As String)
				mstrFTRDocLocale = pstrFTRDocLocale
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRTermGen.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRTermGen() As String
			Get
				Return mstrFTRTermGen
			End Get
			Set(ByVal pstrFTRTermGen As String)
				mstrFTRTermGen = pstrFTRTermGen
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRRelevance Method.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRRelevanceMethod() As String
			Get
				Return mstrFTRRelevanceMethod
			End Get
			Set(ByVal pstrFTRRelevanceMethod As String)
				mstrFTRRelevanceMethod = pstrFTRRelevanceMethod
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRMainServerVirtualDirectory.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRMainServerVirtualDirectory() As String
			Get
				' The backing field has a different name, but the element name comes from the
				' property, so only renaming the property changes the XML.
				Return mstrFTRServiceVirtualDirectory
			End Get
			Set(ByVal pstrFTRServiceVirtualDirectory As String)
				mstrFTRServiceVirtualDirectory = pstrFTRServiceVirtualDirectory
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRMainServer.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRMainServer() As String
			Get
				Return mstrFTRMainServer
			End Get
			Set(ByVal pstrFTRMainServer As String)
				mstrFTRMainServer = pstrFTRMainServer
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRServers.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRServers() As String
			Get
				' All server names share this one string; no separator is defined or checked here.
				Return mstrFTRServers
			End Get
			Set(ByVal pstrFTRServers As String)
				mstrFTRServers = pstrFTRServers
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRSTOPPROPERTIES.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRStopProperties() As String
			Get
				' Stop properties also arrive as one string and are not split here.
				Return mstrFTRStopProperties
			End Get
			Set(ByVal pstrFTRStopProperties As String)
				mstrFTRStopProperties = pstrFTRStopProperties
			End Set
		End Property
#End Region

	End Class
	''' <summary>
	''' This class holds the action together with the index items or the search object.
	''' </summary>
	Public Class XFTRAction
		''' <summary>
		''' Nothing here enforces that only one of XFTRIndex and XFTRSearch is set, or that either
		''' matches Action; both start as Nothing and are omitted from the XML until set.
		''' </summary>
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrAction As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mobjFTRIndexItems As List(Of XFTRIndexObject)
		<System.Xml.Serialization.XmlIgnore()> _
		Private mobjFTRSearch As XFTRSearchObject

#Region "Public Functions"
		''' <summary>
		''' This method contains the constructor
		''' </summary>
		Public Sub New()
			mstrAction = Nothing
			mobjFTRIndexItems = Nothing
			mobjFTRSearch = Nothing
		End Sub
#End Region

#Region "Properties"
		''' <summary>
		''' This property contains the action.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property Action() As String
			Get
				Return mstrAction
			End Get
			Set(ByVal pstrAction As String)
				' Action is free text; no list of allowed actions is defined in this class.
				mstrAction = pstrAction
			End Set
		End Property

		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRIndex() As List(Of XFTRIndexObject)
			Get
				' Items are written as repeated XFTRIndex elements directly inside the parent, one
				' per item, with no wrapping list element.
				Return mobjFTRIndexItems
			End Get
			Set(ByVal pobjFTRIndexItem As List(Of XFTRIndexObject))
				mobjFTRIndexItems = pobjFTRIndexItem
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRSearch object.
		''' </summary>
		''' <value>None.</value>
		''' <returns>XFTRSearchObject.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRSearch() As XFTRSearchObject
			Get
				Return mobjFTRSearch
			End Get
			Set(ByVal pobjFTRSearchItem As XFTRSearchObject)
				mobjFTRSearch = pobjFTRSearchItem
			End Set
		End Property
#End Region
	End Class

	''' <summary>
	''' Search part of an action: the criteria, the hosts to search, the properties-and-content code
	''' and the query limit, the same values FTRSearchRequest carries under other names.
	''' </summary>
	Public Class XFTRSearchObject
		<System.Xml.Serialization.XmlIgnore()> _
		Private mobjSearchCriteria As XFTRCoreObject
		<System.Xml.Serialization.XmlIgnore()> _
		Private mobjSearchHosts As List(Of XFTRHostDetails)
		<System.Xml.Serialization.XmlIgnore()> _
		Private mintSearchPropertiesAndContent As Integer
		<System.Xml.Serialization.XmlIgnore()> _
		Private mintMaxQueryLimit As Integer

#Region "Public Functions"
		''' <summary>
		''' This method contains the constructor
		''' </summary>
		Public Sub New()
			mobjSearchCriteria = Nothing
			mobjSearchHosts = Nothing
			' Nothing assigned to an Integer stores 0, so both codes start at 0 and, being value
			' types, are always written to the XML.
			mintSearchPropertiesAndContent = Nothing
			mintMaxQueryLimit = Nothing
		End Sub
#End Region

#Region "Properties"
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRSearchCriteria() As XFTRCoreObject
			Get
				' Search criteria reuse XFTRCoreObject, the same type that describes an object
				' being indexed.
				Return mobjSearchCriteria
			End Get
			Set(ByVal pobjSearchCriteria As XFTRCoreObject)
				mobjSearchCriteria = pobjSearchCriteria
			End Set
		End Property

		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRSearchHostDetails() As List(Of XFTRHostDetails)
			Get
				' Each host becomes its own XFTRSearchHostDetails element; Nothing or an empty
				' list writes none.
				Return mobjSearchHosts
			End Get
			Set(ByVal pobjSearchHosts As List(Of XFTRHostDetails))
				mobjSearchHosts = pobjSearchHosts
			End Set
		End Property

		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRSearchPropertiesAndContent() As Integer
			Get
				Return mintSearchPropertiesAndContent
			End Get
			Set(ByVal pintSearchPropertiesAndContent As Integer)
				mintSearchPropertiesAndContent = pintSearchPropertiesAndContent
			End Set
		End Property

		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRSearchMaxQueryLimit() As Integer
			Get
				Return mintMaxQueryLimit
			End Get
			Set(ByVal pintMaxQueryLimit As Integer)
				mintMaxQueryLimit = pintMaxQueryLimit
			End Set
		End Property
#End Region
	End Class

	''' <summary>
	''' One object to index: a key, its class and property data, and optional file details; all
	''' three start as Nothing and are omitted until set.
	''' </summary>
	Public Class XFTRIndexObject
		<System.Xml.Serialization.XmlIgnore()> _
		Private mobjCoreObject As XFTRCoreObject
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrKey As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mobjFTRFileInfo As XFTRFileInfo

#Region "Public Functions"
		''' <summary>
		''' This method contains the constructor
		''' </summary>
		Public Sub New()
			mobjCoreObject = Nothing
			mstrKey = Nothing
			mobjFTRFileInfo = Nothing
		End Sub
#End Region

#Region "Properties"
		''' <summary>
		''' This property contains the XFTRIndex Key.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
	Public Property XFTRKey() As String
			Get
				' The key is stored as given; uniqueness across the items of one action is not
				' checked here.
				Return mstrKey
			End Get
			Set(ByVal pstrKey As String)
				mstrKey = pstrKey
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRIndex Core Object.
		''' </summary>
		''' <value>None.</value>
		''' <returns>XFTRCoreObject.</returns>
		<System.Xml.Serialization.XmlElement()> _
	Public Property XFTRIndexCoreObject() As XFTRCoreObject
			Get
				Return mobjCoreObject
			End Get
			Set(ByVal pobjCoreObject As XFTRCoreObject)
				mobjCoreObject = pobjCoreObject
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRIndex file information.
		''' </summary>
		''' <value>None.</value>
		''' <returns>XFTRFileInfo.</returns>
		<System.Xml.Serialization.XmlElement()> _
	Public Property XFTRFile() As XFTRFileInfo
			Get
				Return mobjFTRFileInfo
			End Get
			Set(ByVal pobjFileInfo As XFTRFileInfo)
				mobjFTRFileInfo = pobjFileInfo
			End Set
		End Property

#End Region

	End Class

	''' <summary>
	''' Class, classification, config and file type of one object plus its property list; used both
	''' for items to index and for search criteria.
	''' </summary>
	Public Class XFTRCoreObject
#Region "Private Variables"
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrClassdef As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrClassification As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrConfig As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrSearchFileType As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mobjFTRProperties As List(Of XFTRProperty)
#End Region

#Region "Public Functions"
		''' <summary>
		''' This method contains the constructor
		''' </summary>
		Public Sub New()
			mstrClassdef = Nothing
			mstrClassification = Nothing
			mstrConfig = Nothing
			mstrSearchFileType = Nothing
			mobjFTRProperties = Nothing
		End Sub
#End Region

#Region "Properties"
		''' <summary>
		''' This property contains the XFTRClassdef.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRClassdef() As String
			Get
				Return mstrClassdef
			End Get
			Set(ByVal pstrClassdef As String)
				mstrClassdef = pstrClassdef
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRClassification.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRClassification() As String
			Get
				Return mstrClassification
			End Get
			Set(ByVal pstrClassification As String)
				mstrClassification = pstrClassification
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRSearchFileType.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRSearchFileType() As String
			Get
				Return mstrSearchFileType
			End Get
			Set(ByVal pstrSearchFileType As String)
				mstrSearchFileType = pstrSearchFileType
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRconfig.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRConfig() As String
			Get
				' The element name XFTRConfig also appears on XFTRData with the XFTRConfiguration
				' type; they do not clash because they sit under different parents.
				Return mstrConfig
			End Get
			Set(ByVal pstrconfig As String)
				mstrConfig = pstrconfig
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTR properties.
		''' </summary>
		''' <value>None.</value>
		''' <returns>List of XFTRProperty.</returns>
		Public Property XFTRProperties() As List(Of XFTRProperty)
			Get
				' Without XmlElement this list is written wrapped: an XFTRProperties element
				' containing one XFTRProperty element per item. Adding XmlElement would flatten it
				' and change the XML format.
				Return mobjFTRProperties
			End Get
			Set(ByVal pobjFTRProperties As List(Of XFTRProperty))
				mobjFTRProperties = pobjFTRProperties
			End Set
		End Property
#End Region
	End Class

	''' <summary>
	''' A single name and value pair; both are strings, so typed values are written as text and read
	''' back as text.
	''' </summary>
	Public Class XFTRProperty

#Region "Private Variables"
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrPropertyName As String
		<System.Xml.Serialization.XmlIgnore()> _
		Private mstrPropertyValue As String
#End Region

#Region "Public Functions"
		''' <summary>
		''' This method contains the constructor
		''' </summary>
		Public Sub New()
			mstrPropertyName = Nothing
			mstrPropertyValue = Nothing
		End Sub
#End Region

#Region "Properties"
		''' <summary>
		''' This property contains the XFTRPropertyName.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRPropertyName() As String
			Get
				Return mstrPropertyName
			End Get
			Set(ByVal pstrPropertyName As String)
				mstrPropertyName = pstrPropertyName
			End Set
		End Property

		''' <summary>
		''' This property contains the XFTRPropertyValue.
		''' </summary>
		''' <value>None.</value>
		''' <returns>String.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRPropertyValue() As String
			Get
				Return mstrPropertyValue
			End Get
			Set(ByVal pstrPropertyValue As String)
				mstrPropertyValue = pstrPropertyValue
			End Set
		End Property
#End Region
	End Class
	''' <summary>
	''' File details of one indexed object: filter name, path, file type and host details.
	''' </summary>
	Public Class XFTRFileInfo
#Region "Private Variables"
        <System.Xml.Serialization.XmlIgnore()> _
        Private mstrFilterName As String
        <System.Xml.Serialization.XmlIgnore()> _
        Private mstrFilePath As String
        <System.Xml.Serialization.XmlIgnore()> _
        Private mstrFileType As String
        <System.Xml.Serialization.XmlIgnore()> _
        Private mobjHostDetails As XFTRHostDetails
#End Region

#Region "Public Functions"
        ''' <summary>
        ''' This method contains the constructor
        ''' </summary>
        Public Sub New()
            mstrFilterName = Nothing
            mstrFilePath = Nothing
            mstrFileType = Nothing
            mobjHostDetails = Nothing
        End Sub
#End Region

#Region "Properties"
        <System.Xml.Serialization.XmlElement()> _
        Public Property XFTRFilterName() As String
            Get
                Return mstrFilterName
            End Get
            Set(ByVal pstrFilterName As String)
                mstrFilterName = pstrFilterName
            End Set
        End Property

        ''' <summary>
        ''' This property contains the XFTRFilePath.
        ''' </summary>
        ''' <value>None.</value>
        ''' <returns>String.</returns>
        <System.Xml.Serialization.XmlElement()> _
        Public Property XFTRFilePath() As String
            Get
                Return mstrFilePath
            End Get
            Set(ByVal pstrFilePath As String)
                mstrFilePath = pstrFilePath
            End Set
        End Property

        ''' <summary>
        ''' This property contains the XFTRIndexFileType.
        ''' </summary>
        ''' <value>None.</value>
        ''' <returns>String.</returns>
        <System.Xml.Serialization.XmlElement()> _
        Public Property XFTRIndexFileType() As String
            Get
                ' The element is XFTRIndexFileType though the field is mstrFileType; the element
                ' name follows the property.
                Return mstrFileType
            End Get
            Set(ByVal pstrFileType As String)
                mstrFileType = pstrFileType
            End Set
        End Property

		''' <summary>
		''' This property contains the XFTRHostInfo.
		''' </summary>
		''' <value>None.</value>
		''' <returns>XFTRHostDetails.</returns>
		<System.Xml.Serialization.XmlElement()> _
		Public Property XFTRHostInfo() As XFTRHostDetails
			Get
				Return mobjHostDetails
			End Get
			Set(ByVal pobjHostDetails As XFTRHostDetails)
				mobjHostDetails = pobjHostDetails
			End Set
		End Property
#End Region

	End Class

	''' <summary>
	''' Host name and secured flag; the same shape as FTRHostDetails in the data contracts, under
	''' XFTR names.
	''' </summary>
	Public Class XFTRHostDetails
#Region "Private Variables"
        <System.Xml.Serialization.XmlIgnore()> _
        Private mstrHostName As String
        <System.Xml.Serialization.XmlIgnore()> _
        Private mblnIsHostSecured As Boolean
#End Region

#Region "Public Functions"
        ''' <summary>
        ''' This method contains the constructor
        ''' </summary>
        Public Sub New()
            mstrHostName = Nothing
            ' Nothing assigned to a Boolean stores False, so a new host is not secured.
            mblnIsHostSecured = Nothing
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' This property contains the XFTRHostName.
        ''' </summary>
        ''' <value>None.</value>
        ''' <returns>String.</returns>
        <System.Xml.Serialization.XmlElement()> _
        Public Property XFTRHostName() As String
            Get
                Return mstrHostName
            End Get
            Set(ByVal pstrHostName As String)
                mstrHostName = pstrHostName
            End Set
        End Property

        ''' <summary>
        ''' This property contains the XFTRIsHostSecured boolean.
        ''' </summary>
        ''' <value>None.</value>
        ''' <returns>Boolean.</returns>
        <System.Xml.Serialization.XmlElement()> _
        Public Property XFTRIsHostSecured() As Boolean
            Get
                ' Reading accepts true, false, 1 or 0, as XML Schema booleans allow; writing
                ' always gives true or false.
                Return mblnIsHostSecured
            End Get
            Set(ByVal pblnIsHostSecured As Boolean)
                mblnIsHostSecured = pblnIsHostSecured
            End Set
        End Property
#End Region
    End Class
End Namespace
