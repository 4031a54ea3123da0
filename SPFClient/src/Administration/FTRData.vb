' Defines four serializable contract types that carry full-text data between this client and the
' service, exchanged as XML by element name and contract namespace. They share no state and only
' nest: FTRData holds an FTRFileInfo, FTRFileInfo holds an FTRHostDetails, and FTRSearchRequest
' holds an FTRHostDetails array plus the FTROptions type defined elsewhere in this namespace.
' Every property reads and writes its backing field directly, so nothing is validated and unset
' members keep the CLR defaults of Nothing, 0 or False. Option Strict is Off in this file, unlike
' its neighbours, so implicit narrowing conversions would compile here.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization

Namespace Administration
    
    ''' <summary>
    ''' The data contract name and namespace must match what the service sends, because the
    ''' serializer matches incoming elements by both. The two string pieces join into one constant,
    ''' so a stray space at the split would change the namespace and stop these members being
    ''' recognised. DebuggerStepThrough makes the debugger step over these accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="FTRData", [Namespace]:="http://schemas.datacontract.org/2004/07/SPF.Common.FTR.Contracts.Typ"& _ 
        "es")>  _
    Public Class FTRData
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        ''' <summary>
        ''' Holds any elements the serializer finds that this class does not declare, so a newer
        ''' service's extra members survive a read and are written back when the same object is sent
        ''' again.
        ''' </summary>
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Config is a plain String here and in FTRSearchRequest, with no format enforced by this
        ''' code.
        ''' </summary>
        Private ConfigField As String
        
        Private FTRClassDefDisplayNameField As String
        
        Private FTRClassdefField As String
        
        ''' <summary>
        ''' A nested contract object, serialized inline as a child element, which stays Nothing
        ''' unless the caller or the incoming message supplies one.
        ''' </summary>
        Private FTRIndexFileInfoField As FTRFileInfo
        
        Private FTRIndexPropertyValuesField As String
        
        Private FTROBIDDomainIDField As String
        
        ''' <summary>
        ''' With no Name argument, the property name becomes the element name on the wire, so
        ''' renaming the property breaks compatibility with the service. With no Order argument,
        ''' members are written in alphabetical order by name.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Config() As String
            Get
                Return Me.ConfigField
            End Get
            Set
                Me.ConfigField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRClassDefDisplayName() As String
            Get
                Return Me.FTRClassDefDisplayNameField
            End Get
            Set
                Me.FTRClassDefDisplayNameField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRClassdef() As String
            Get
                Return Me.FTRClassdefField
            End Get
            Set
                Me.FTRClassdefField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Callers that reach FTRIndexFileInfo.FTRHostInfo must check each level for Nothing, since
        ''' neither object is created here.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRIndexFileInfo() As FTRFileInfo
            Get
                Return Me.FTRIndexFileInfoField
            End Get
            Set
                Me.FTRIndexFileInfoField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRIndexPropertyValues() As String
            Get
                Return Me.FTRIndexPropertyValuesField
            End Get
            Set
                Me.FTRIndexPropertyValuesField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTROBIDDomainID() As String
            Get
                Return Me.FTROBIDDomainIDField
            End Get
            Set
                Me.FTROBIDDomainIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Implements IExtensibleDataObject, so the serializer stores unknown data here on read and
        ''' replays it on write. Replacing or clearing it drops those round-tripped members.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Describes a file with its path, filter name, a string identifier and the host that holds it.
    ''' It is sent only as part of FTRData.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="FTRFileInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/SPF.Common.FTR.Contracts.Typ"& _ 
        "es")>  _
    Public Class FTRFileInfo
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private DocVersionOBIDDomainUIDField As String
        
        Private FTRFilePathField As String
        
        Private FTRFilterNameField As String
        
        ''' <summary>
        ''' Links to the host contract below, and the same FTRHostDetails type is also used in the
        ''' FTRSearchRequest host array.
        ''' </summary>
        Private FTRHostInfoField As FTRHostDetails
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DocVersionOBIDDomainUID() As String
            Get
                Return Me.DocVersionOBIDDomainUIDField
            End Get
            Set
                Me.DocVersionOBIDDomainUIDField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRFilePath() As String
            Get
                Return Me.FTRFilePathField
            End Get
            Set
                Me.FTRFilePathField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRFilterName() As String
            Get
                Return Me.FTRFilterNameField
            End Get
            Set
                Me.FTRFilterNameField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRHostInfo() As FTRHostDetails
            Get
                Return Me.FTRHostInfoField
            End Get
            Set
                Me.FTRHostInfoField = value
            End Set
        End Property
        
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries a host name and a flag, and is used both singly inside FTRFileInfo and as array
    ''' elements in FTRSearchRequest.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="FTRHostDetails", [Namespace]:="http://schemas.datacontract.org/2004/07/SPF.Common.FTR.Contracts.Typ"& _ 
        "es")>  _
    Public Class FTRHostDetails
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private FTRHostNameField As String
        
        ''' <summary>
        ''' A Boolean field defaults to False, so a host that is never set, or a message that omits
        ''' the element, reads as not secured.
        ''' </summary>
        Private FTRIsHostSecuredField As Boolean
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRHostName() As String
            Get
                Return Me.FTRHostNameField
            End Get
            Set
                Me.FTRHostNameField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRIsHostSecured() As Boolean
            Get
                Return Me.FTRIsHostSecuredField
            End Get
            Set
                Me.FTRIsHostSecuredField = value
            End Set
        End Property
        
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Bundles the inputs for a search into one message: text criteria, a class-definition string,
    ''' an FTROptions object, a host list, two Integer settings and two Long counts. The proxy in
    ''' SPFFTRServiceClient sends it whole.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="FTRSearchRequest", [Namespace]:="http://schemas.datacontract.org/2004/07/SPF.Common.FTR.Contracts.Typ"& _ 
        "es")>  _
    Public Class FTRSearchRequest
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private ConfigField As String
        
        Private FTRClassdefField As String
        
        ''' <summary>
        ''' A reference to the FTROptions contract, which raises change notifications unlike the
        ''' classes in this file. It stays Nothing until assigned.
        ''' </summary>
        Private FTROptionsField As FTROptions
        
        ''' <summary>
        ''' Integer members default to 0 and are still written when left unset, so the service
        ''' always receives a value even if the caller never sets one.
        ''' </summary>
        Private FTRSearchMaxQueryLimitField As Integer
        
        Private FTRSearchPropertiesAndContentField As Integer
        
        ''' <summary>
        ''' An array of host contracts. Nothing and an empty array are serialized differently, so
        ''' the caller's choice between them reaches the service as is.
        ''' </summary>
        Private HostDetailsField() As FTRHostDetails
        
        ''' <summary>
        ''' A 64-bit count that defaults to 0, and it is not checked for negative values before
        ''' sending.
        ''' </summary>
        Private ItemsToReadField As Long
        
        Private ItemsToSkipField As Long
        
        Private SearchCriteriaField As String
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Config() As String
            Get
                Return Me.ConfigField
            End Get
            Set
                Me.ConfigField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRClassdef() As String
            Get
                Return Me.FTRClassdefField
            End Get
            Set
                Me.FTRClassdefField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTROptions() As FTROptions
            Get
                Return Me.FTROptionsField
            End Get
            Set
                Me.FTROptionsField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRSearchMaxQueryLimit() As Integer
            Get
                Return Me.FTRSearchMaxQueryLimitField
            End Get
            Set
                Me.FTRSearchMaxQueryLimitField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTRSearchPropertiesAndContent() As Integer
            Get
                Return Me.FTRSearchPropertiesAndContentField
            End Get
            Set
                Me.FTRSearchPropertiesAndContentField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property HostDetails() As FTRHostDetails()
            Get
                Return Me.HostDetailsField
            End Get
            Set
                Me.HostDetailsField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ItemsToRead() As Long
            Get
                Return Me.ItemsToReadField
            End Get
            Set
                Me.ItemsToReadField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ItemsToSkip() As Long
            Get
                Return Me.ItemsToSkipField
            End Get
            Set
                Me.ItemsToSkipField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SearchCriteria() As String
            Get
                Return Me.SearchCriteriaField
            End Get
            Set
                Me.SearchCriteriaField = value
            End Set
        End Property
        
        ''' <summary>
        ''' As in the other contracts, this preserves members this client does not know about when a
        ''' received request object is sent again.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
    End Class
End Namespace
