Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.Serialization

Namespace SPF.Common.FTR.Contracts.Types
    ''' <summary>
    ''' The class that contains the FTR data of an object to index. 
    ''' </summary>
    <DataContract()> _
    Public Class FTRData
#Region "Private Variables"
        ''' <summary>
        ''' Every field starts as Nothing. DataContractSerializer does not call this constructor
        ''' when deserializing, so members missing from a message are also Nothing.
        ''' </summary>
        Private mstrOBIDDomainID As String
        Private mobjFTRFileInfo As FTRFileInfo
        Private mstrClassdef As String
        Private mstrConfig As String
        Private mstrProperties As String
        Private mstrFTRClassDefDisplayName As String
#End Region

        Public Sub New()
            mstrOBIDDomainID = Nothing
            mobjFTRFileInfo = Nothing
            mstrClassdef = Nothing
            mstrConfig = Nothing
            mstrProperties = Nothing
            mstrFTRClassDefDisplayName = Nothing
        End Sub
        ''' <summary>
        ''' The property used to get or set the object ID
        ''' </summary>
        <DataMember()> _
        Public Property FTROBIDDomainID() As String
            Get
                ' Each DataMember takes its wire name from the property, not the field; renaming a
                ' property breaks the contract with the other side.
                Return mstrOBIDDomainID
            End Get
            Set(ByVal pstrObjectID As String)
                ' Stored as given; no format is checked.
                mstrOBIDDomainID = pstrObjectID
            End Set
        End Property
        ''' <summary>
        ''' The property used to get or set the class definition belonging to the property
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
        ''' The property used to get or set the config of object being indexed
        ''' </summary>
        <DataMember()> _
        Public Property Config() As String
            Get
                Return mstrConfig
            End Get
            Set(ByVal pstrConfig As String)
                mstrConfig = pstrConfig
                Return
            End Set
        End Property
        ''' <summary>
        ''' The property used to get or set the file information belonging to the property
        ''' </summary>
        <DataMember()> _
        Public Property FTRIndexFileInfo() As FTRFileInfo
            Get
                ' May be Nothing; check it before reading the path or host details nested inside.
                Return mobjFTRFileInfo
            End Get
            Set(ByVal pobjFTRFileInfo As FTRFileInfo)
                mobjFTRFileInfo = pobjFTRFileInfo
            End Set
        End Property
        ''' <summary>
        ''' The property used to get or set the Index Property Values
        ''' </summary>
        <DataMember()> _
        Public Property FTRIndexPropertyValues() As String
            Get
                ' All property values travel as one string, so the sender must encode several
                ' values and the receiver must parse them the same way.
                Return mstrProperties
            End Get
            Set(ByVal pobjPropertyValues As String)
                mstrProperties = pobjPropertyValues
            End Set
        End Property
        ''' <summary>
        ''' The property used to get or set the ClassDefDisplayName.
        ''' </summary>
        <DataMember()> _
        Public Property FTRClassDefDisplayName() As String
            Get
                Return mstrFTRClassDefDisplayName
            End Get
            Set(ByVal pobjClassDefDisplayName As String)
                mstrFTRClassDefDisplayName = pobjClassDefDisplayName
            End Set
        End Property
    End Class
End Namespace
