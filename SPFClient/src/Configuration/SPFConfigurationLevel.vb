' Represents one level of a configuration, read from an XmlElement. The constructor copies the
' DomainUID, OBID and Name attributes once, while ClassDefinitionUID is read from the element on
' every call. ConfigItem fetches the matching object from the session the first time it is read
' and then keeps it. SPFConfigurationLevelCollection.Add sets the back-reference to the containing
' collection.
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Interface
Imports System.Xml

Namespace Configuration
    ''' <summary>An individual level in the configuration
    ''' </summary>
    Public Class SPFConfigurationLevel
        Implements IHasXmlNode

#Region "member variables"

        Private mobjConfigurationLevelCollection As SPFConfigurationLevelCollection = Nothing
        Private mstrDomainUID As String = ""
        Private mstrOBID As String = ""
        Private mstrName As String = ""
        ''' <summary>
        ''' The element is kept and not copied. GetNode returns this same instance, so outside edits
        ''' to it change ClassDefinitionUID.
        ''' </summary>
        Private mnodLevel As XmlElement
        Private mobjSPFSession As SPFSession

        ''' <summary>
        ''' Holds the object fetched by ConfigItem, so the lookup runs only until it returns
        ''' something.
        ''' </summary>
        Private mobjConfigItem As IObject

#End Region

#Region "Create/Destroy"

        Friend Sub New(ByVal pnodLevel As XmlElement, ByVal pobjSPFSession As SPFSession)
            mnodLevel = pnodLevel
            ' GetAttribute returns an empty string for a missing attribute, so these fields are
            ' never Nothing after construction.
            mstrDomainUID = mnodLevel.GetAttribute("DomainUID")
            mstrOBID = mnodLevel.GetAttribute("OBID")
            mstrName = mnodLevel.GetAttribute("Name")
            mobjSPFSession = pobjSPFSession
        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property SPFSession() As SPFSession
            Get
                Return mobjSPFSession
            End Get
        End Property

        ''' <summary>The level's OBID
        ''' </summary>
        Public ReadOnly Property OBID() As String
            Get
                Return mstrOBID
            End Get
        End Property

        ''' <summary>The level's Name
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return mstrName
            End Get
        End Property

        ''' <summary>The level's Domain UID
        ''' </summary>
        Public ReadOnly Property DomainUID() As String
            Get
                Return mstrDomainUID
            End Get
        End Property
        ''' <summary>The SPFConfigurationLevelCollection containing this level.  Set
        '''        when this level is added to the collection.
        ''' </summary>
        Public Property SPFConfigurationLevelCollection() As SPFConfigurationLevelCollection
            Get
                Return mobjConfigurationLevelCollection
            End Get
            Set(ByVal Value As SPFConfigurationLevelCollection)
                mobjConfigurationLevelCollection = Value
            End Set
        End Property

        Public ReadOnly Property ClassDefinitionUID() As String
            Get
                ' This is read from the element each time, so unlike OBID, Name and DomainUID it
                ' reflects later changes to the node.
                Return mnodLevel.GetAttribute("ClassDefinitionUID")
            End Get
        End Property

        Public ReadOnly Property ConfigItem As IObject
            Get
                ' The object is looked up by OBID and DomainUID. If the lookup returns Nothing,
                ' the next read tries again.
                If mobjConfigItem Is Nothing Then
                    mobjConfigItem = SPFSession.GetObjectByOBID(mstrOBID, mstrDomainUID)
                End If
                Return mobjConfigItem
            End Get
        End Property

#End Region

        Public Function GetNode() As System.Xml.XmlNode Implements Xml.IHasXmlNode.GetNode
            Return mnodLevel
        End Function


    End Class
End Namespace
