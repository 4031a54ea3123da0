Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.Serialization

Namespace SPF.Common.FTR.Contracts.Types
    ''' <summary>
    ''' The class that contains the FTR options. 
    ''' </summary>
    <DataContract()> _
    Public Class FTROptions

#Region "Private Variables"
        ''' <summary>
        ''' The same settings exist under XFTR names in XFTRConfiguration, which holds more besides;
        ''' keep the two aligned when a setting is added or renamed.
        ''' </summary>
        Private mstrFTRCharCode As String
        Private mstrFTRANDToken As String
        Private mstrFTRCollectionName As String
        Private mstrFTRIndexingType As String
        Private mstrFTRORToken As String
        Private mstrFTRNOTToken As String
        Private mstrFTRSSDriverName As String
        Private mstrFTRServiceVirtualDirectory As String
        Private mstrFTRMainServer As String
#End Region

        ''' <summary>
        ''' All settings start as Nothing; deserialization skips this constructor, so a setting
        ''' absent from the message is Nothing as well.
        ''' </summary>
        Public Sub New()
            mstrFTRCharCode = Nothing
            mstrFTRANDToken = Nothing
            mstrFTRCollectionName = Nothing
            mstrFTRIndexingType = Nothing
            mstrFTRORToken = Nothing
            mstrFTRNOTToken = Nothing
            mstrFTRSSDriverName = Nothing
            mstrFTRServiceVirtualDirectory = Nothing
            mstrFTRMainServer = Nothing
        End Sub

        ''' <summary>
        ''' The property used to get or set the query character ? or %.
        ''' </summary>
        <DataMember()> _
        Public Property FTRCharCode() As String
            Get
                ' Held as a String, not a Char, so length is not checked and an empty or
                ' multi-character value passes through.
                Return mstrFTRCharCode
            End Get
            Set(pstrFTRCharCode As String)
                mstrFTRCharCode = pstrFTRCharCode
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set Index AND Search tokens.
        ''' </summary>
        <DataMember()> _
        Public Property FTRANDToken() As String
            Get
                ' The AND, OR and NOT tokens are separate strings; nothing here checks that they
                ' differ or are non-empty.
                Return mstrFTRANDToken
            End Get
            Set(pstrFTRANDToken As String)
                mstrFTRANDToken = pstrFTRANDToken
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set which file to use when building the index, query, or search engines.
        ''' </summary>
        <DataMember()> _
        Public Property FTRCollectionName() As String
            Get
                Return mstrFTRCollectionName
            End Get
            Set(pstrFTRCollectionName As String)
                mstrFTRCollectionName = pstrFTRCollectionName
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set the indexing type.
        ''' </summary>
        <DataMember()> _
        Public Property FTRIndexingType() As String
            Get
                ' Indexing type is free text; no set of allowed values is defined here.
                Return mstrFTRIndexingType
            End Get
            Set(pstrFTRIndexingType As String)
                mstrFTRIndexingType = pstrFTRIndexingType
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set Index OR tokens.
        ''' </summary>
        <DataMember()> _
        Public Property FTRORToken() As String
            Get
                Return mstrFTRORToken
            End Get
            Set(pstrFTRORToken As String)
                mstrFTRORToken = pstrFTRORToken
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set the index NOT tokens.
        ''' </summary>
        <DataMember()> _
        Public Property FTRNOTToken() As String
            Get
                Return mstrFTRNOTToken
            End Get
            Set(pstrFTRNOTToken As String)
                mstrFTRNOTToken = pstrFTRNOTToken
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set the active query manager driver name.
        ''' </summary>
        <DataMember()> _
        Public Property FTRSSDriverName() As String
            Get
                Return mstrFTRSSDriverName
            End Get
            Set(pstrFTRSSDriverName As String)
                mstrFTRSSDriverName = pstrFTRSSDriverName
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set the virtual directory of the main server.
        ''' </summary>
        <DataMember()> _
        Public Property FTRMainServerVirtualDirectory() As String
            Get
                ' The backing field is named for a service directory, but the wire name is
                ' FTRMainServerVirtualDirectory, taken from the property; only renaming the
                ' property changes the contract.
                Return mstrFTRServiceVirtualDirectory
            End Get
            Set(pstrFTRServiceVirtualDirectory As String)
                mstrFTRServiceVirtualDirectory = pstrFTRServiceVirtualDirectory
            End Set
        End Property

        ''' <summary>
        ''' The property used to get or set the main server name.
        ''' </summary>
        <DataMember()> _
        Public Property FTRMainServer() As String
            Get
                ' Server name and virtual directory are stored apart; this class never joins them
                ' into an address.
                Return mstrFTRMainServer
            End Get
            Set(pstrFTRMainServer As String)
                mstrFTRMainServer = pstrFTRMainServer
            End Set
        End Property
    End Class
End Namespace
