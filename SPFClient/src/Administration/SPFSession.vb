Imports SPF.Diagnostics
Imports System.ComponentModel
Imports SPF.Client.Configuration
Imports SPF.Client.Schema
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Interface
Imports SPF.Client.CoreServices
Imports SPF.Common.Shortcut

Namespace Administration
    ''' <summary>
    ''' Stores and manages all information for a user's session with SPF.
    ''' This includes the configuration they are working with and other
    ''' semi-persistent properties that are shared by various objects
    ''' within SPF.
    ''' </summary>
    Public Class SPFSession
        Implements System.Xml.IHasXmlNode
        Implements IDTCSPFSession

#Region "Methods Shortcut"
        ''' <summary>
        ''' Class for representing the Shortcut Method
        ''' </summary>
        Public Class ShortcutMethod
            'Properties of Shortcut Methods
            Public Property OBID As String = ""
            Public Property DisplayAs As String = ""
            Public Property Icon As String = ""
            Public Property DisplayText As String = ""
            Public Property Tooltip As String = ""
            ''' <summary>
            ''' Default sort position, used when MSEQ is absent.
            ''' </summary>
            Public Property Seq As Integer = 99
            Public Property NoOfObjs As String = "1"
            Public Property IsCreateAPI As Boolean = False 'Make API
            Public Property InterfaceDef As String = ""
            Public Property InterfaceDefList As List(Of String) = Nothing

            ''' <summary>
            ''' Builds one shortcut method from a server SCUT element. MOBID, MDAS, MSDT, MAPINO and
            ''' MAPICR must be non-empty and an interface definition must be given; otherwise
            ''' ArgumentException is thrown before any property is set. MSIC, MSTT and MSEQ are
            ''' optional.
            ''' </summary>
            Public Sub New(pnodItem As Xml.XmlElement, pstrIDef As String)
                If String.IsNullOrEmpty(pnodItem.GetAttribute("MOBID")) Then
                    Throw New ArgumentException("Attribute MOBID not present")
                End If
                If String.IsNullOrEmpty(pnodItem.GetAttribute("MDAS")) Then
                    Throw New ArgumentException("Attribute MDAS not present")
                End If
                If String.IsNullOrEmpty(pnodItem.GetAttribute("MSDT")) Then
                    Throw New ArgumentException("Attribute MSDT not present")
                End If
                If String.IsNullOrEmpty(pnodItem.GetAttribute("MAPINO")) Then
                    Throw New ArgumentException("Attribute MAPINO not present")
                End If
                If String.IsNullOrEmpty(pnodItem.GetAttribute("MAPICR")) Then
                    Throw New ArgumentException("Attribute MAPICR not present")
                End If
                If String.IsNullOrEmpty(pstrIDef) Then
                    Throw New ArgumentException("Idef not present")
                End If
                InterfaceDefList = New List(Of String)
                Me.OBID = pnodItem.GetAttribute("MOBID")
                Me.DisplayAs = pnodItem.GetAttribute("MDAS")
                Me.Icon = pnodItem.GetAttribute("MSIC")
                Me.DisplayText = pnodItem.GetAttribute("MSDT")
                Me.Tooltip = pnodItem.GetAttribute("MSTT")
                If Not String.IsNullOrEmpty(pnodItem.GetAttribute("MSEQ")) Then
                    ' Int32.TryParse writes 0 when it fails. A non-numeric MSEQ therefore gives
                    ' Seq 0 and sorts first, while an absent or empty MSEQ keeps the default 99.
                    Int32.TryParse(pnodItem.GetAttribute("MSEQ"), Me.Seq)
                End If
                ' Kept as the server's string; it is neither parsed nor validated here.
                Me.NoOfObjs = pnodItem.GetAttribute("MAPINO")
                Dim str As String = pnodItem.GetAttribute("MAPICR")
                ' Boolean.TryParse accepts only "True" or "False", ignoring case and surrounding
                ' whitespace. Any other MAPICR text leaves IsCreateAPI False even though the
                ' attribute itself is required.
                If Not Boolean.TryParse(str, Me.IsCreateAPI) Then
                    Me.IsCreateAPI = False
                End If
                Me.InterfaceDef = pstrIDef
                ' InterfaceDefList starts with the interface this shortcut was loaded for.
                Me.InterfaceDefList.Add(pstrIDef)
            End Sub
        End Class

        ''' <summary>
        ''' Class for comparing two shortcut Methods
        ''' </summary>
        Public Class ShortcutMethodComparer
            Implements IComparer(Of ShortcutMethod)

            ''' <summary>
            ''' Orders shortcut methods by ascending Seq only. Equal Seq values compare as 0, and
            ''' List.Sort is not stable, so methods that share a Seq may come out in any order.
            ''' </summary>
            Public Function Compare(x As ShortcutMethod, y As ShortcutMethod) As Integer Implements IComparer(Of ShortcutMethod).Compare
                If x.Seq = y.Seq Then
                    Return 0
                End If
                If x.Seq > y.Seq Then
                    Return 1
                End If
                If x.Seq < y.Seq Then
                    Return -1
                End If
            End Function 'Compare
        End Class
#End Region

#Region "Events"
        '''******************************************************************************
        ''' <summary>
        ''' This event is raised before the session is closed and allows the user to cancel 
        ''' the session closure.
        ''' </summary>
        '''******************************************************************************
        Public Event Closing(ByVal sender As SPFSession, ByRef args As CancelEventArgs) Implements IDTCSPFSession.Closing
        ''' <summary>
        ''' Raised only after Closing was not cancelled, the temp folder was deleted and the session
        ''' collection was cleared.
        ''' </summary>
        Public Event Closed(ByVal sender As SPFSession) Implements IDTCSPFSession.Closed
        ''' <summary>
        ''' Event that gets raised when a relationship is expanded and the result
        ''' of that expansion is to be displayed.
        ''' </summary>
        '''******************************************************************************
        Public Event RelationshipExpanded(ByVal pobjSPFSession As SPFSession, ByVal pobjBaseObject As Schema.Interface.IObject, ByVal pobjRelation As Schema.Model.EdgeDefForRole) Implements IDTCSPFSession.RelationshipExpanded
        '''******************************************************************************
        ''' <summary>
        ''' Event that gets raised when a method is invoked
        ''' </summary>
        '''******************************************************************************
        Public Event MethodInvoked(ByVal pobjSPFSession As SPFSession, ByVal pobjBaseObject As Schema.Interface.IObject, ByVal pobjMethod As Schema.Model.SPFMethodForRole) Implements IDTCSPFSession.MethodInvoked
        ''' <summary>
        ''' Event that gets raised to indicate that new objects have been retrieved.
        ''' </summary>
        Public Event NewObjects(ByVal sender As SPFSession, ByVal args As SPF.Client.Schema.Model.BaseObjectsEventArgs) Implements IDTCSPFSession.NewObjects
        ''' <summary>
        ''' Event which is raised to retrieve Column Headers for a column set.
        ''' </summary>
        Public Event ColumnHeadersRequired(sender As Object, args As SPF.Client.Schema.Model.ColumnHeadersRequiredEventArgs) Implements IDTCSPFSession.ColumnHeadersRequired

        Public Event DoParentRepaint() Implements IDTCSPFSession.DoParentRepaint

        ''' <summary>
        ''' Event raised when the visual style changes.
        ''' </summary>
        Public Shared Event OnControlStyleChanged As StyleChangeEventHandler

        ''' <summary>
        ''' Signature of the shared OnControlStyleChanged event. Handlers receive no arguments and
        ''' read the new style from VisualStyle or StaticVisualStyle.
        ''' </summary>
        Public Delegate Sub StyleChangeEventHandler()

#End Region

#Region "Constructors"
        ''' <summary>
        ''' This field is shared, so the visual style is one value across all sessions in the
        ''' process. 3 is also the fallback that StaticVisualStyle forces.
        ''' </summary>
        Private Shared mintVisualStyle As Integer = 3
        Private mobjSPFSessionCollection As SPFSessionCollection
        Private mobjMasterCollection As MasterObjectCollection
        ''' <summary>
        ''' Configuration for querying.  Note that the property returns a working
        ''' configuration that can be plugged into any query.  If the value is set 
        ''' to a configuration that is different from the working query configuration, any 
        ''' changes are made in the actual configuration in the MultiConfigQueryCollection.
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjConfigurationQuery As SPF.Client.Configuration.SPFConfiguration
        ''' <summary>
        ''' Configuration for creating objects.
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjConfigurationCreate As SPF.Client.Configuration.SPFConfiguration
        Private mobjMultiConfigQuery As SPF.Client.Configuration.SPFConfigurationCollection
        Private mobjRoleCollection As IObjectDictionary
        Private mobjUser As ISPFLoginUser
        Private mstrSessionID As String = ""
        Private mblnIsInitializing As Boolean = False
        ''' <summary>
        ''' The current Statuses selected.
        ''' </summary>
        ''' <remarks></remarks>
        Private mstrSelectedConfigStatuses As String = ""
        ''' <summary>
        ''' Builds the session from the login reply, and the order matters. The user container is
        ''' instantiated first so the user object is in MasterCollection for the lookup below. The
        ''' scoped-by dictionaries are created only after the user and role containers, so those
        ''' early instantiations skip the scoped-by server calls.
        ''' </summary>
        Friend Sub New(ByRef pobjSPFSessionCollection As SPFSessionCollection, pdomUserXml As Xml.XmlDocument, pobjSPFConnection As SPFConnection)
            mobjSPFSessionCollection = pobjSPFSessionCollection
            mobjMasterCollection = New MasterObjectCollection(Me)
            mobjSPFConnection = pobjSPFConnection
            Dim CurrentUserOBID As String
            ' /Reply/SessionID is required. The session ID also names the temp folder removed on
            ' Close.
            mstrSessionID = pdomUserXml.SelectSingleNode("/Reply/SessionID").InnerText
            Dim oContainer As IObjectDictionary
            oContainer = InstantiateContainer(pdomUserXml.SelectSingleNode("/Reply/Container"))

            ' Set up the current user.
            CurrentUserOBID = pdomUserXml.SelectSingleNode("/Reply/Container/*/ISPFLoginUser/parent::*/IObject/@OBID").Value
            mobjUser = CType(Me.MasterCollection(CurrentUserOBID).Interfaces("ISPFLoginUser"), ISPFLoginUser)
            ' The master collection holds the user's object only weakly; the container keeps it alive
            ' until mobjUser holds it.
            GC.KeepAlive(oContainer)

            ' Create an object configuration object.
            mobjMultiConfigQuery = New SPFConfigurationCollection(Me, CType(pdomUserXml.SelectSingleNode("/Reply/QueryConfigs"), Xml.XmlElement))
            ' Set first config as current
            If Not mobjMultiConfigQuery Is Nothing Then
                ' The first query configuration in the collection becomes the working query
                ' configuration.
                mobjConfigurationQuery = mobjMultiConfigQuery(0)
            End If

            ' Create an object configuration object for the create.
            mobjConfigurationCreate = New SPFConfiguration(Me, CType(pdomUserXml.SelectSingleNode("/Reply/ConfigurationCreate"), Xml.XmlElement))

            ' Get the roles for this user.
            mobjRoleCollection = InstantiateContainer(pdomUserXml.SelectSingleNode("/Reply/Roles"))

            ' Instantiate a list of properties that make up
            ' an object's attributes.  This is a small list copied
            ' from the class schema.
            mobjPropertiesScopedBy = New Dictionary(Of String, String)
            ' DynIconName is seeded into each property dictionary, and ObjDefUID into
            ' PropertiesIsRequired, before any server data arrives. OnDeSerializeSBys never
            ' overwrites an existing key, so these seeded values always win over server values for
            ' the same UIDs.
            mobjPropertiesScopedBy.Add("DynIconName", "StringType")

            mobjPropertiesDisplayAs = New Dictionary(Of String, String)
            mobjPropertiesDisplayAs.Add("DynIconName", "DynIconName")

            mobjPropertiesScopedByUID = New Dictionary(Of String, String)
            mobjPropertiesScopedByUID.Add("DynIconName", "string")

            'Defect 1T-053D44
            mobjPropertiesInterfaceUID = New Dictionary(Of String, String)
            mobjPropertiesInterfaceUID.Add("DynIconName", "Dynamic Attributes")

            'Defect 1T-132920
            mobjPropertiesIsRequired = New Dictionary(Of String, Boolean)
            mobjPropertiesIsRequired.Add("DynIconName", False)
            mobjPropertiesIsRequired.Add("ObjDefUID", False)
            mobjInterfacesDisplayAs = New Dictionary(Of String, String)

            'Init shortcutmethod collection
            mobjShortcutMethods = New Dictionary(Of String, List(Of ShortcutMethod))

            'Init shortcutrelation collection
            mobjShortcutRelations = New Dictionary(Of String, IList(Of ISPFShortcut))

            ' Receives the built-in interface list, which is sent in one GetScopedBysForIDefs
            ' call.
            Dim parrTempClassDefList As List(Of String) = New List(Of String)

            'Run a routine to add all the basic ones.
            OnAddBasicOnes(parrTempClassDefList)

            'Go back to the server and get all the scoped bys for all the interfaces
            'that were found in the XML document that was retrieved from the server
            OnCallServerToCaptureIDefs(parrTempClassDefList)

            ' Create a schema collection for this client
            mobjClientSchema = New ClientSchema(Me)

            mobjSpecializedRelDefs = New Dictionary(Of String, Dictionary(Of String, String))

            ' Builds the Dictionaries of Specialized Rel Definitions
            Dim colSpecRelDefs As Xml.XmlNodeList = pdomUserXml.SelectNodes("/Reply/SpecRels/Specs")
            For Each SpecRelDef As Xml.XmlElement In colSpecRelDefs
                ' Specialized relationship definitions are grouped by abstract definition, with
                ' each Spec stored as both key and value. Example: Abst R with Specs R1 and R2
                ' gives R → {R1:R1, R2:R2}. A Spec repeated under the same Abst makes
                ' Dictionary.Add throw ArgumentException.
                If mobjSpecializedRelDefs.ContainsKey(SpecRelDef.GetAttribute("Abst")) = False Then
                    mobjSpecializedRelDefs.Add(SpecRelDef.GetAttribute("Abst"), New Dictionary(Of String, String))
                End If
                mobjSpecializedRelDefs.Item(SpecRelDef.GetAttribute("Abst")).Add(SpecRelDef.GetAttribute("Spec"), SpecRelDef.GetAttribute("Spec"))
            Next

            'Requirement 1T-10522D
            'Builds the list of AccessibleModules
            mobjAccessibleModules = New List(Of String)

            'Reads the accessible modules for the corresponding user.
            Dim colAccessibleModules As Xml.XmlNodeList = pdomUserXml.SelectNodes("/Reply/AccessibleModules/Module")
            For Each oAccModule As Xml.XmlElement In colAccessibleModules
                ' Module IDs are added as given, duplicates included.
                mobjAccessibleModules.Add(oAccModule.GetAttribute("ModuleID"))
            Next

        End Sub

#End Region
        Private mobjSPFCoreDataService As ISPFCoreDataService

        <CLSCompliant(False)>
        Public Property SPFCoreService As ISPFCoreDataService Implements IDTCSPFSession.SPFCoreService
            Get
                Return mobjSPFCoreDataService
            End Get
            Set(ByVal Value As ISPFCoreDataService)
                mobjSPFCoreDataService = Value
            End Set
        End Property

#Region "Member Variables"
        Private mstrCurEffectivityDate As SPFDate = Nothing
        Private mstrChgOBID As String = ""
        Private mblnApplyEffectivity As Boolean = False
        Private mblnUseCreateConfigForQuery As Boolean = False
        Private mblnIgnoreConfig As Boolean = False
        Private mblnCascadeRHM As Boolean = False
        Private mblnLookAhead As Boolean = False
        Private mblnPopPropertiesGridOnRHM As Boolean = True
        Private mtypPlainMenus As SPF.Client.Forms.VisualMenuStyle = SPF.Client.Forms.VisualMenuStyle.IDE
        Private mblnInboxChecklists As Boolean = True
        Friend mblnAutoLogin As Boolean = False
        Private mobjPicklistItemDisplay As SPFSession.PicklistItemDisplayTypes
        Private mblnShowDescriptionInTreeview As Boolean = True
        Private mtypHyperlinkDestination As SPF.Client.Forms.SPFExpandRelType = SPF.Client.Forms.SPFExpandRelType.NewWindow
        Private mblnUserInboxConfigurationFiltering As Boolean = False
        Private mblnShowAlwaysUpdateRefDialog As Boolean = True
        Private mblnDisplayWindowPerConfig As Boolean = False
        Private mblnForceUcaseInToolbar As Boolean = False
        Private mblnDestroyWindowsOnConfigChange As Boolean = False
        Private mblnQueryBySelectedConfigsOnly As Boolean = False
        Private mobjSPFOptions As IObject
        Private mblnPrintFormVisual As Boolean = False

        '*************************************
        '  Used to contain all properties and whether
        '  they are scoped by. This is for the Property grid.
        '*************************************
        Private mobjPropertiesScopedBy As Dictionary(Of String, String)
        Private mobjPropertiesDisplayAs As Dictionary(Of String, String)
        Private mobjInterfacesDisplayAs As Dictionary(Of String, String)  'CR 1T-04BF3B
        Private mobjPropertiesScopedByUID As Dictionary(Of String, String)  'Defect 1T-044DD2
        Private mobjPropertiesInterfaceUID As Dictionary(Of String, String)  'Defect 1T-053D44
        Private mobjPropertiesIsRequired As Dictionary(Of String, Boolean)

        '*************************************
        '  Used to contain list of specialized relationship definitions
        '*************************************
        Private mobjSpecializedRelDefs As Dictionary(Of String, Dictionary(Of String, String))

        '*************************************
        '  Defect 1T-107E2A
        '  Used to contain all the enum entries maintained against enum listtype uids
        '  for e.g. pstrEnumListTypeUID = "ProjectTypes"
        '*************************************
        Private mobjEnumEntriesByEnumUID As Hashtable

        '*************************************
        '  Used to contain all Items by Target Interface
        '*************************************
        Private mobjItemsByTargetInterface As Hashtable

        Private mblnOverrideMaxSQLLimit As Boolean = False
        Private mstrToolSchemaName As String
        Private mdomToolSchemaDocument As Xml.XmlDocument
        Private mobjClientSchema As ClientSchema
        Private mblnDisplayInternalNames As Boolean = False
        Private mblnGUIDisplayInternalNames As Boolean = False
        Private mblnAutoTabToDoList As Boolean = False
        Private mblnModelessForms As Boolean = False
        Private mblnAutoRefreshOnRHMClick As Boolean = True
        Private mblnCaseSensitive As Boolean = False
        Private mblnApplyCaseSensitivity As Boolean = False
        Private mblnMaximizeFileWindow As Boolean = False
        Private mblnEdgeLookAheadOff As Boolean = False
        Private mblnSuppressMultipleObjectQueryScope As Boolean = False
        Private mblnAutoRefreshInbox As Boolean = True

        '*************************************
        '  Allows the server to return a list of the
        '  containers by domain.
        '*************************************
        Private marrDomainContainers As Common.Collections.StringArrayCollection

        '*************************************
        '  Allows the server to return a list of the
        '  class definitions that don't have domains. This is used
        '  to tell the server which class definition we want
        '  to have domains applied to and return to us.
        '*************************************
        Private marrClassDefsWithDomain As Hashtable

        '*************************************
        '  Collection of Domain Default Containers
        '*************************************
        Private mobjDomainDefaultContainers As Common.Collections.StringCollection

        '*************************************
        '  Connection to SPF server
        '*************************************
        Private mobjSPFConnection As SPFConnection = Nothing

        '*************************************
        '  Property that contains all of the includes
        '  Rel Defs
        '*************************************
        Private mobjIncludesRelDefs As IObjectDictionary = Nothing

        '*************************************
        '  Property that contains class definitions by Display Column Set Name
        '*************************************
        Private mobjClassDefDisplayColumnSets As Dictionary(Of String, String)

        '*************************************
        '  Contains the access levels of the interfaces
        '*************************************
        Private mhshInterfaceAccessLevels As Hashtable

        '*************************************
        '  The Items in the Create configuration
        '  Make up most of what is in the User's
        '  configuration.
        '*************************************
        Private mobjConfigTop As IObject = Nothing

        '*************************************
        '  Used to contain all column sets needed for queries and headers.
        '*************************************
        Private mobjColumnHeaderCollectionGroup As ISPFColumnSetDictionary

        '*************************************
        '   List to call the server once to capture ID Fetch the ScopedBys for
        '   Each Interface Definition
        '*************************************
        Private marrIDefList As List(Of String) = New List(Of String)

        ''' <summary>
        ''' Directory for the image files.
        ''' </summary>
        ''' <remarks></remarks>
        Private mstrImagesDir As String = ""

#End Region

#Region "Shortcut Support"
        ''' <summary>
        ''' Collection of methods and their shortcut attributes.  Stored on a per I-Def UID basis (In capitals) {Example : "BASEOBJECT"}
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjShortcutMethods As Dictionary(Of String, List(Of ShortcutMethod))

        ''' <summary>
        ''' Relationship shortcuts for the user.  Stored on a per I-Def UID basis (In capitals) {Example : "BASEOBJECT"}
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjShortcutRelations As IDictionary(Of String, IList(Of ISPFShortcut))

        ''' <summary>
        ''' Defines whether shortcuts are enabled for the session
        ''' </summary>
        ''' <remarks></remarks>
        Private mblnShortcutsEnabled As Boolean = True

        ''' <summary>
        ''' When shortcuts are enabled, defines what they are displayed as (Toolbar, MenuItems etc.).
        ''' </summary>
        ''' <remarks></remarks>
        Private mintShortcutDisplayStyle As Integer = 0

        ''' <summary>
        ''' Defines where shortcuts are displayed within the RHM
        ''' </summary>
        ''' <remarks></remarks>
        Private mstrShortcutLocation As String = ""
#End Region


#Region "Public Properties"

        Private mblnShowRelTimes As Boolean
        Public ReadOnly Property ShowRelTimes As Boolean Implements IDTCSPFSession.ShowRelTimes
            Get
                ' Recomputed from DebugLevel on every read: True only at level 2 or above, so
                ' level 1 gives False.
                Me.mblnShowRelTimes = False
                If Me.DebugLevel > 1 Then
                    Me.mblnShowRelTimes = True
                End If
                Return Me.mblnShowRelTimes
            End Get
        End Property

        '''**************************************
        '''Property to store the Single Configuration Statuses which a 
        ''' user selected (This property will be used in Single End Point queries). 
        '''**************************************
        Public Property SelectedConfigStatuses As String Implements IDTCSPFSession.SelectedConfigStatuses
            Get
                Return Me.mstrSelectedConfigStatuses
            End Get

            Set(ByVal Value As String)
                Me.mstrSelectedConfigStatuses = Value
            End Set

        End Property


        Public ReadOnly Property InterfaceAccessLevels() As Hashtable Implements IDTCSPFSession.InterfaceAccessLevels
            Get
                ' Created on first access. Keys have the form "<interface UID>_<configuration
                ' string>", as built by AddInterfaceAccessLevels.
                If mhshInterfaceAccessLevels Is Nothing Then
                    mhshInterfaceAccessLevels = New Hashtable
                End If

                Return mhshInterfaceAccessLevels
            End Get
        End Property

        Public ReadOnly Property SPFSessionCollection() As SPFSessionCollection Implements IDTCSPFSession.SPFSessionCollection
            Get
                Return mobjSPFSessionCollection
            End Get
        End Property

        ''' <summary>
        ''' All objects that are currently in memory and controlled by SPF.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property MasterCollection() As MasterObjectCollection Implements IDTCSPFSession.MasterCollection
            Get
                Return mobjMasterCollection
            End Get
        End Property

        ''' <summary>
        ''' Gets the SPFConnection to which this SPFSession belongs
        ''' </summary>
        ''' <remarks>Is Read Only. </remarks>
        Public ReadOnly Property SPFConnection() As SPFConnection Implements IDTCSPFSession.SPFConnection
            Get
                ' Reads the connection through the session collection, whereas Connection,
                ' DebugLevel, DebugLogDirectory and CalledFrom use the connection passed to the
                ' constructor.
                Return Me.SPFSessionCollection.SPFConnection
            End Get
        End Property

        Public ReadOnly Property User() As ISPFLoginUser Implements IDTCSPFSession.User
            Get
                Return mobjUser
            End Get
        End Property

        Public ReadOnly Property ConfigurationMultiQuery() As SPFConfigurationCollection Implements IDTCSPFSession.ConfigurationMultiQuery
            Get
                Return mobjMultiConfigQuery
            End Get
        End Property

        ''' <summary>
        ''' Working Configuration for querying.  Note that the property returns a working
        ''' configuration that can be plugged into any query.  If the value is set 
        ''' to a configuration that is different from the working query configuration, any 
        ''' changes are made in the actual configuration in the MultiConfigQueryCollection.
        ''' </summary>
        ''' <value></value>
        Public Property ConfigurationQuery() As SPFConfiguration Implements IDTCSPFSession.ConfigurationQuery
            Get
                Return mobjConfigurationQuery
            End Get
            Set(ByVal Value As SPFConfiguration)
                ' Nothing is replaced by a new empty query configuration, so after any set the
                ' getter never returns Nothing.
                If Value Is Nothing Then
                    mobjConfigurationQuery = New SPFConfiguration(Me, SPFConfiguration.SPFConfigurationType.Query)
                Else
                    mobjConfigurationQuery = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets the configuration object that represents the object configuration
        ''' on the objects that are currently being displayed in the window.
        ''' </summary>
        Public Property ConfigurationCreate() As SPFConfiguration Implements IDTCSPFSession.ConfigurationCreate
            Get
                Return mobjConfigurationCreate
            End Get
            Set(ByVal Value As SPFConfiguration)
                mobjConfigurationCreate = Value
            End Set
        End Property

        ''' <summary>
        '''Gets the unique identifier (Session ID) used while working in a connection. 
        ''' </summary>
        ''' <value></value>
        Public Property SessionID() As String Implements IDTCSPFSession.SessionID
            Get
                Return mstrSessionID
            End Get
            Set(ByVal Value As String)
                mstrSessionID = Value
            End Set
        End Property

        ''' <summary>
        ''' Determines whether history is being used.
        ''' </summary>
        ''' <value></value>
        Public Property ApplyEffectivity() As Boolean Implements IDTCSPFSession.ApplyEffectivity
            Get
                Return mblnApplyEffectivity
            End Get
            Set(ByVal Value As Boolean)
                mblnApplyEffectivity = Value
            End Set
        End Property

        ''' <summary>
        ''' The Date being used when history is on
        ''' </summary>
        ''' <value></value>
        Public Property EffectivityDate() As SPFDate Implements IDTCSPFSession.EffectivityDate
            Get
                Return mstrCurEffectivityDate
            End Get
            Set(ByVal Value As SPFDate)
                mstrCurEffectivityDate = Value
            End Set
        End Property

        ''' <summary>
        ''' The OBID of the last Change made to the database
        ''' </summary>
        ''' <value></value>
        Public Property ChgOBID() As String Implements IDTCSPFSession.ChgOBID
            Get
                Return mstrChgOBID
            End Get
            Set(ByVal Value As String)
                mstrChgOBID = Value
            End Set
        End Property

        Public Property UseCreateConfigForQuery() As Boolean Implements IDTCSPFSession.UseCreateConfigForQuery
            Get
                Return mblnUseCreateConfigForQuery
            End Get
            Set(ByVal Value As Boolean)
                mblnUseCreateConfigForQuery = Value
            End Set
        End Property

        Public Property IgnoreConfig() As Boolean Implements IDTCSPFSession.IgnoreConfig
            Get
                Return mblnIgnoreConfig
            End Get
            Set(ByVal Value As Boolean)
                mblnIgnoreConfig = Value
            End Set
        End Property

        Public Property CascadeRHMenus() As Boolean Implements IDTCSPFSession.CascadeRHMenus
            Get
                Return mblnCascadeRHM
            End Get
            Set(ByVal Value As Boolean)
                mblnCascadeRHM = Value
            End Set
        End Property

        ''' <summary>
        ''' Determines whether `Look Ahead' is enabled for
        ''' the session.
        ''' </summary>
        ''' <value></value>
        Public Property LookAhead() As Boolean Implements IDTCSPFSession.LookAhead
            Get
                Return mblnLookAhead
            End Get
            Set(ByVal Value As Boolean)
                ' Every set, even one that leaves the value unchanged, calls
                ' MarkAllDisplayedObjectAsOfDate on the master collection.
                mblnLookAhead = Value
                'Loop through the forms and call markalldisplayedobjectsasofdate to see if new
                'relationships are present or not...
                Me.MasterCollection.MarkAllDisplayedObjectAsOfDate()
            End Set
        End Property

        Public Property PopPropGridOnRHMClick() As Boolean Implements IDTCSPFSession.PopPropGridOnRHMClick
            Get
                Return mblnPopPropertiesGridOnRHM
            End Get
            Set(ByVal Value As Boolean)
                mblnPopPropertiesGridOnRHM = Value
            End Set
        End Property

        Public Property MenuStyle() As SPF.Client.Forms.VisualMenuStyle Implements IDTCSPFSession.MenuStyle
            Get
                Return mtypPlainMenus
            End Get
            Set(ByVal Value As SPF.Client.Forms.VisualMenuStyle)
                mtypPlainMenus = Value
            End Set
        End Property

        Public Property InboxChecklists() As Boolean Implements IDTCSPFSession.InboxChecklists
            Get
                Return mblnInboxChecklists
            End Get
            Set(ByVal Value As Boolean)
                mblnInboxChecklists = Value
            End Set
        End Property
        Public ReadOnly Property AutoLogin() As Boolean Implements IDTCSPFSession.AutoLogin
            Get
                Return mblnAutoLogin
            End Get
        End Property
        Public Property PicklistItemDisplay() As PicklistItemDisplayTypes Implements IDTCSPFSession.PicklistItemDisplay
            Get
                Return mobjPicklistItemDisplay
            End Get
            Set(ByVal Value As PicklistItemDisplayTypes)
                mobjPicklistItemDisplay = Value
            End Set
        End Property

        Public Property ShowDescriptionInTreeview() As Boolean Implements IDTCSPFSession.ShowDescriptionInTreeview
            Get
                Return mblnShowDescriptionInTreeview
            End Get
            Set(ByVal Value As Boolean)
                mblnShowDescriptionInTreeview = Value
            End Set
        End Property

        Public Property HyperlinkDestination() As SPF.Client.Forms.SPFExpandRelType Implements IDTCSPFSession.HyperlinkDestination
            Get
                Return mtypHyperlinkDestination
            End Get
            Set(ByVal Value As SPF.Client.Forms.SPFExpandRelType)
                mtypHyperlinkDestination = Value
            End Set
        End Property
        Public Property UserInboxConfigurationFiltering() As Boolean Implements IDTCSPFSession.UserInboxConfigurationFiltering
            Get
                Return mblnUserInboxConfigurationFiltering
            End Get
            Set(ByVal Value As Boolean)
                mblnUserInboxConfigurationFiltering = Value
            End Set
        End Property

        Public Property SPFShowAlwaysUpdateReferenceDialog() As Boolean Implements IDTCSPFSession.SPFShowAlwaysUpdateReferenceDialog
            Get
                Return mblnShowAlwaysUpdateRefDialog
            End Get
            Set(ByVal Value As Boolean)
                mblnShowAlwaysUpdateRefDialog = Value
            End Set
        End Property

#Region "User Roles"

        ''' <summary>
        ''' Contains all of the roles for the user.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property RoleCollection() As IObjectDictionary Implements IDTCSPFSession.RoleCollection
            Get
                Return mobjRoleCollection
            End Get
            Set(ByVal Value As SPF.Client.Schema.Collection.IObjectDictionary)
                mobjRoleCollection = Value
            End Set
        End Property
#End Region
        ''' <summary>
        ''' This SPFOption is introduced to check whether the user want to force UCASE for the value in the toolbar drill down.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property ForceUcaseInToolbar() As Boolean Implements IDTCSPFSession.ForceUcaseInToolbar
            Get
                Return mblnForceUcaseInToolbar
            End Get
            Set(ByVal Value As Boolean)
                mblnForceUcaseInToolbar = Value
            End Set
        End Property

        ''' ************************************************
        ''' <summary>
        ''' This spfoption shows if we need multiple file windows one for each config.
        ''' </summary>
        ''' ************************************************
        Public Property DisplayWindowPerConfig() As Boolean Implements IDTCSPFSession.DisplayWindowPerConfig
            Get
                Return mblnDisplayWindowPerConfig
            End Get
            Set(ByVal Value As Boolean)
                mblnDisplayWindowPerConfig = Value
            End Set
        End Property

        ''' ************************************************
        ''' <summary>
        ''' This spfoption closes all the forms when a Configuration is referenced into the Working Configuration
        ''' </summary>
        ''' ************************************************
        Public Property DestroyWindowsOnConfigChange() As Boolean Implements IDTCSPFSession.DestroyWindowsOnConfigChange
            Get
                Return mblnDestroyWindowsOnConfigChange
            End Get
            Set(ByVal Value As Boolean)
                mblnDestroyWindowsOnConfigChange = Value
            End Set
        End Property

        Public Property QueryBySelectedConfigsOnly() As Boolean Implements IDTCSPFSession.QueryBySelectedConfigsOnly
            Get
                Return mblnQueryBySelectedConfigsOnly
            End Get

            Set(ByVal Value As Boolean)
                mblnQueryBySelectedConfigsOnly = Value
            End Set
        End Property

        Public Property SPFOptions() As SPF.Client.Schema.Interface.IObject Implements IDTCSPFSession.SPFOptions
            Get
                Return mobjSPFOptions
            End Get

            Set(value As SPF.Client.Schema.Interface.IObject)
                mobjSPFOptions = value
            End Set
        End Property

        Public Property PrintFormVisual() As Boolean Implements IDTCSPFSession.PrintFormVisual
            Get
                Return mblnPrintFormVisual
            End Get

            Set(Value As Boolean)
                mblnPrintFormVisual = Value
            End Set
        End Property
        ''' <summary>
        ''' Contains a list of all of the properties available to objects, and
        ''' an 'Item' value indicating whether the property is
        ''' scoped by a value, and if so, whether the values is contained
        ''' in a type or an enum.  The key is the
        ''' PropertyDefinitionUID, the item value is 'StringType', 'enumType' or 'typeType'.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property PropertiesScopedBy() As Dictionary(Of String, String) Implements IDTCSPFSession.PropertiesScopedBy
            Get
                Return mobjPropertiesScopedBy
            End Get
        End Property

        Public ReadOnly Property PropertiesDisplayAs() As Dictionary(Of String, String) Implements IDTCSPFSession.PropertiesDisplayAs
            Get
                Return mobjPropertiesDisplayAs
            End Get
        End Property

        Public ReadOnly Property PropertiesScopedByUID() As Dictionary(Of String, String) Implements IDTCSPFSession.PropertiesScopedByUID 'Defect 1T-044DD2
            Get
                Return mobjPropertiesScopedByUID
            End Get
        End Property

        'Defect 1T-053D44
        Public ReadOnly Property PropertiesInterfaceUID() As Dictionary(Of String, String) Implements IDTCSPFSession.PropertiesInterfaceUID
            Get
                Return mobjPropertiesInterfaceUID
            End Get
        End Property

        'Defect 1T-132920
        Public ReadOnly Property PropertiesIsRequired() As Dictionary(Of String, Boolean) Implements IDTCSPFSession.PropertiesIsRequired
            Get
                Return mobjPropertiesIsRequired
            End Get
        End Property

        Public ReadOnly Property InterfacesDisplayAs() As Dictionary(Of String, String) Implements IDTCSPFSession.InterfacesDisplayAs
            Get
                Return mobjInterfacesDisplayAs
            End Get
        End Property

        Public ReadOnly Property SpecializedRelDefs() As Dictionary(Of String, Dictionary(Of String, String)) Implements IDTCSPFSession.SpecializedRelDefs
            Get
                Return mobjSpecializedRelDefs
            End Get
        End Property
        ''' <summary>
        ''' Externally accessible flag to determine whether or not we show the max # of items
        ''' We will not need to incorporate this aspect into the options dialog of SPF
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property OverrideMaxSQLLimit() As Boolean Implements IDTCSPFSession.OverrideMaxSQLLimit
            Get
                Return mblnOverrideMaxSQLLimit
            End Get
            Set(ByVal Value As Boolean)
                mblnOverrideMaxSQLLimit = Value
            End Set
        End Property
        ''' <summary>
        ''' Used to hold the currently selected tool schema name
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property ToolSchemaName() As String Implements IDTCSPFSession.ToolSchemaName
            Get
                Return mstrToolSchemaName
            End Get
            Set(ByVal Value As String)
                mstrToolSchemaName = Value
            End Set
        End Property
        ''' <summary>
        ''' Used to hold the schema document that will allow
        ''' IndexNavigation to work
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property ToolSchemaDocument() As Xml.XmlDocument Implements IDTCSPFSession.ToolSchemaDocument
            Get
                Return mdomToolSchemaDocument
            End Get
            Set(ByVal Value As Xml.XmlDocument)
                mdomToolSchemaDocument = Value
            End Set
        End Property

        ''' <summary>
        ''' Contains a collection of all IUID property keys, and their mapping enum listtype entries collection
        ''' </summary>
        ''' <param name="pstrPropertyDefUID">
        ''' pstrPropertyDefUID -> key
        ''' </param>
        ''' <remarks></remarks>
        Public ReadOnly Property Enums(ByVal pstrPropertyDefUID As String) As IObjectDictionary
            Get
                Dim objEnumsCollection As IObjectDictionary = Nothing
                Dim strPropertyDefUID As String = String.Empty
                Dim request As ServerRequest

                If (Me.PropertiesScopedByUID.ContainsKey(pstrPropertyDefUID)) Then
                    strPropertyDefUID = Me.PropertiesScopedByUID(pstrPropertyDefUID)
                End If

                ' Entries are cached by enum list type UID, so properties scoped by the same list
                ' share one server call per session.
                If (mobjEnumEntriesByEnumUID Is Nothing) Then
                    mobjEnumEntriesByEnumUID = New Hashtable
                End If

                If (Not mobjEnumEntriesByEnumUID.Contains(strPropertyDefUID)) Then
                    request = New ServerRequest(Me, "GetEnumListTypeEntries")

                    request.AddQueryElement("EnumListTypeUID", strPropertyDefUID)
                    request.Execute()
                    ' A failed request returns Nothing and caches nothing, so the next access asks
                    ' the server again.
                    If request.HasFailures() Then
                        Return objEnumsCollection
                    End If

                    objEnumsCollection = request.GetItems()

                    mobjEnumEntriesByEnumUID.Add(strPropertyDefUID, objEnumsCollection)
                Else
                    objEnumsCollection = CType(mobjEnumEntriesByEnumUID(strPropertyDefUID), IObjectDictionary)
                End If
                Return objEnumsCollection
            End Get
        End Property
        'Contains the ClientSchema that is to be used for this session.
        Public ReadOnly Property ClientSchema() As ClientSchema Implements IDTCSPFSession.ClientSchema
            Get
                Return mobjClientSchema
            End Get
        End Property

        Public Property AutoRefreshOnRHMClick() As Boolean Implements IDTCSPFSession.AutoRefreshOnRHMClick
            Get
                Return mblnAutoRefreshOnRHMClick
            End Get
            Set(ByVal Value As Boolean)
                mblnAutoRefreshOnRHMClick = Value
            End Set
        End Property

        Public Property AutoRefreshInbox() As Boolean Implements IDTCSPFSession.AutoRefreshInbox
            Get
                Return mblnAutoRefreshInbox
            End Get
            Set(ByVal Value As Boolean)
                mblnAutoRefreshInbox = Value
            End Set
        End Property

        ''' <summary>
        ''' Turns `Look Ahead' Off for relationships
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property EdgeLookAheadOff() As Boolean Implements IDTCSPFSession.EdgeLookAheadOff
            Get
                Return mblnEdgeLookAheadOff
            End Get
            Set(ByVal Value As Boolean)
                mblnEdgeLookAheadOff = Value
                ' Displayed objects are marked again only while LookAhead is on; with it off, the
                ' flag is just stored.
                If LookAhead = True Then
                    Me.MasterCollection.MarkAllDisplayedObjectAsOfDate()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or Sets the flag whether the SPF should suppress showing 'Multiple Scope Object Query'
        ''' tool item appearing for certains addins. True to suppress and False to show.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property SuppressMultipleObjectQueryScope() As Boolean Implements IDTCSPFSession.SuppressMultipleObjectQueryScope
            Get
                Return mblnSuppressMultipleObjectQueryScope
            End Get
            Set(ByVal Value As Boolean)
                mblnSuppressMultipleObjectQueryScope = Value
            End Set
        End Property

        Public Property CaseSensitive() As Boolean Implements IDTCSPFSession.CaseSensitive
            Get
                Return mblnCaseSensitive
            End Get
            Set(ByVal Value As Boolean)
                mblnCaseSensitive = Value
            End Set
        End Property

        Public Property ApplyCaseSensitivity() As Boolean Implements IDTCSPFSession.ApplyCaseSensitivity
            Get
                Return mblnApplyCaseSensitivity
            End Get
            Set(ByVal Value As Boolean)
                mblnApplyCaseSensitivity = Value
            End Set
        End Property
        Public Property GUIDisplayInternalNames() As Boolean Implements IDTCSPFSession.GUIDisplayInternalNames
            Get
                Return mblnGUIDisplayInternalNames
            End Get
            Set(ByVal Value As Boolean)
                mblnGUIDisplayInternalNames = Value
            End Set
        End Property
        ' Defect 1T-102916: Want to disable auto tab if value is entered in To-Do list (search)
        Public Property AutoTabToDoList() As Boolean Implements IDTCSPFSession.AutoTabToDoList
            Get
                Return mblnAutoTabToDoList
            End Get
            Set(ByVal Value As Boolean)
                mblnAutoTabToDoList = Value
            End Set
        End Property

        Public Property DisplayInternalNames() As Boolean Implements IDTCSPFSession.DisplayInternalNames
            Get
                Return mblnDisplayInternalNames
            End Get
            Set(ByVal Value As Boolean)
                mblnDisplayInternalNames = Value
            End Set
        End Property

        ''' <summary>
        ''' Contains a list (array of containers by their domains which is used in the connection string).
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property DomainContainers() As Common.Collections.StringArrayCollection Implements IDTCSPFSession.DomainContainers
            Get
                ' Fetched once per session and cached. The cache object is created even when the
                ' reply holds no items, so an empty result is not requested again.
                If marrDomainContainers Is Nothing Then
                    'Call the server to grab the containers by their domains
                    Dim request As New ServerRequest(Me, "GetContainerIDsByDomain")
                    request.Execute()
                    marrDomainContainers = New Common.Collections.StringArrayCollection
                    Dim strPreviousDomain As String = ""
                    Dim arrCurrentContainers As String() = Nothing
                    Dim strContainerID As String = ""
                    Dim intCounter As Integer = 0
                    Dim nodColumns As Xml.XmlNodeList = request.Response.SelectNodes("/Reply/Item")
                    If Not nodColumns Is Nothing AndAlso nodColumns.Count > 0 Then
                        For Each Column As Xml.XmlElement In nodColumns
                            Dim strDomainUID As String = Column.GetAttribute("DomainUID")
                            strContainerID = Column.GetAttribute("ContainerID")
                            ' This relies on the reply listing items grouped by DomainUID, because
                            ' a change of domain flushes the array built so far. Example: (D1,C1),
                            ' (D1,C2), (D2,C3) gives D1 → {C1,C2} and D2 → {C3}. The empty-string
                            ' check prevents a flush before the first item has been read.
                            If strPreviousDomain <> "" And strDomainUID <> strPreviousDomain Then
                                marrDomainContainers.Add(strPreviousDomain, arrCurrentContainers)
                                intCounter = 0
                                arrCurrentContainers = Nothing
                            End If
                            If intCounter = 0 Then
                                ReDim arrCurrentContainers(0)
                            Else
                                ' The array grows by one slot per container with ReDim Preserve,
                                ' which copies the array on each growth. intCounter holds the next
                                ' free index.
                                ReDim Preserve arrCurrentContainers(arrCurrentContainers.GetUpperBound(0) + 1)
                            End If
                            arrCurrentContainers(intCounter) = strContainerID
                            strPreviousDomain = strDomainUID
                            intCounter += 1
                        Next

                        ' The last domain is never flushed inside the loop, so it is added here.
                        If arrCurrentContainers.Length > 0 Then
                            marrDomainContainers.Add(strPreviousDomain, arrCurrentContainers)
                        End If

                    End If


                End If

                Return marrDomainContainers
            End Get
        End Property

        ''' <summary>
        ''' Contains a list (hashtable) of all classdefs that have DomainUID as attributes on StructureTypeIndicators.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property ClassDefsWithDomain() As Hashtable Implements IDTCSPFSession.ClassDefsWithDomain
            Get

                ' Fetched once per session and cached, even when the reply is empty.
                If marrClassDefsWithDomain Is Nothing Then
                    'Call the server to grab the class definitions which have domain UID as attributes
                    Dim request As New ServerRequest(Me, "GetClassDefsWithTheirDomain")
                    request.Execute()
                    marrClassDefsWithDomain = New Hashtable
                    Dim nodColumns As Xml.XmlNodeList = request.Response.SelectNodes("/Reply/Item")
                    If Not nodColumns Is Nothing AndAlso nodColumns.Count > 0 Then
                        For Each Column As Xml.XmlElement In nodColumns
                            Dim strClassDefUID As String = Column.GetAttribute("ClassDefUID")
                            Dim strDomainUID As String = Column.GetAttribute("DomainUID")
                            ' Hashtable.Add throws ArgumentException if the reply repeats a
                            ' ClassDefUID.
                            marrClassDefsWithDomain.Add(strClassDefUID, strDomainUID)
                        Next
                    End If
                End If
                Return marrClassDefsWithDomain
            End Get
        End Property
        ''' <summary>
        ''' Contains the collection of the default containers by domain.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property DomainDefaultContainers() As Common.Collections.StringCollection Implements IDTCSPFSession.DomainDefaultContainers
            Get
                ' The getter never returns Nothing. Setting Nothing, as ApplyDefaults does, yields
                ' a fresh empty collection on the next read.
                If mobjDomainDefaultContainers Is Nothing Then
                    mobjDomainDefaultContainers = New Common.Collections.StringCollection
                End If

                Return mobjDomainDefaultContainers
            End Get
            Set(ByVal Value As Common.Collections.StringCollection)
                mobjDomainDefaultContainers = Value
            End Set
        End Property

        ''' <summary>
        ''' Collection of all the items for a target interface definition
        ''' </summary>
        ''' <param name="pstrTargetIDefUID"></param>
        ''' <remarks></remarks>
        Public ReadOnly Property ItemsForTargetInterface(ByVal pstrTargetIDefUID As String) As IObjectDictionary Implements IDTCSPFSession.ItemsForTargetInterface
            Get
                Dim objTargetObjectsCollection As IObjectDictionary
                Dim request As QueryRequest
                Dim result As QueryResult

                If mobjItemsByTargetInterface Is Nothing Then
                    mobjItemsByTargetInterface = New Hashtable
                End If

                ' Cached per target interface UID for the lifetime of the session, with no
                ' invalidation here.
                If (mobjItemsByTargetInterface.Contains(pstrTargetIDefUID)) Then
                    objTargetObjectsCollection = CType(mobjItemsByTargetInterface(pstrTargetIDefUID), IObjectDictionary)
                Else
                    request = New QueryRequest(Me, False)

                    request.AddQueryInterface(pstrTargetIDefUID)
                    result = request.ExecuteQuery()
                    ' An empty result is replaced by an empty ObjectDictionary and cached like any
                    ' other, so an interface with no items is not queried again this session.
                    If result.IObjectDictionary.Count > 0 Then
                        objTargetObjectsCollection = result.IObjectDictionary
                    Else
                        objTargetObjectsCollection = New SPF.Client.Schema.Collection.ObjectDictionary(Me)
                    End If

                    mobjItemsByTargetInterface.Add(pstrTargetIDefUID, objTargetObjectsCollection)
                End If

                Return objTargetObjectsCollection
            End Get
        End Property

        Public ReadOnly Property Connection() As SPFConnection Implements IDTCSPFSession.Connection
            Get
                Return mobjSPFConnection
            End Get
        End Property

        <DefaultValue(GetType(Integer), "0")> _
        <Category("Debugging")> _
        Public Property DebugLevel() As Integer Implements IDTCSPFSession.DebugLevel
            Get
                ' Stored on the connection, so every session that shares the connection sees the
                ' same level. The DefaultValue attribute is designer metadata only and sets
                ' nothing.
                Return mobjSPFConnection.DebugLevel
            End Get

            Set(ByVal Value As Integer)
                mobjSPFConnection.DebugLevel = Value
            End Set

        End Property
        <DefaultValue(GetType(String), "C:\")> _
        <Category("Debugging")> _
        Public Property DebugLogDirectory() As String Implements IDTCSPFSession.DebugLogDirectory
            Get
                Return mobjSPFConnection.DebugLogDirectory
            End Get

            Set(ByVal Value As String)
                mobjSPFConnection.DebugLogDirectory = Value
            End Set

        End Property


        ''' <summary>
        ''' Tells us where the request is being called from
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        <Category("SmartPlant Foundation")> _
        Public Property CalledFrom() As String Implements IDTCSPFSession.CalledFrom
            Get
                Return mobjSPFConnection.CalledFrom
            End Get
            Set(ByVal Value As String)
                mobjSPFConnection.CalledFrom = Value
            End Set
        End Property


        ''' <summary>
        ''' IObjectDictionary of all Rel Def SmartCodes that were Returned on the the SPFConnection
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property IncludesRelDefs() As IObjectDictionary Implements IDTCSPFSession.IncludesRelDefs
            Get
                If (mobjIncludesRelDefs Is Nothing) Then
                    mobjIncludesRelDefs = New ObjectDictionary(Me)
                End If

                Return mobjIncludesRelDefs
            End Get
        End Property

        Public ReadOnly Property ClassDefDisplayColumnSets() As Dictionary(Of String, String) Implements IDTCSPFSession.ClassDefDisplayColumnSets
            Get
                If mobjClassDefDisplayColumnSets Is Nothing Then
                    mobjClassDefDisplayColumnSets = New Dictionary(Of String, String)
                End If

                Return mobjClassDefDisplayColumnSets
            End Get
        End Property

        Public Property ModelessForms() As Boolean Implements IDTCSPFSession.ModelessForms
            Get
                Return mblnModelessForms
            End Get
            Set(ByVal Value As Boolean)
                mblnModelessForms = Value
            End Set
        End Property

        Public Property IsInitializing() As Boolean Implements IDTCSPFSession.IsInitializing
            Get
                Return mblnIsInitializing
            End Get
            Set(ByVal Value As Boolean)
                mblnIsInitializing = Value
            End Set
        End Property

        Public ReadOnly Property ConfigurationTop() As IObject Implements IDTCSPFSession.ConfigurationTop
            Get
                ' Fetched by UID into a throwaway container on first access, and the first
                ' returned object is cached.
                If mobjConfigTop Is Nothing Then
                    mobjConfigTop = Me.GetObjectsByUID("CF_ConfigurationTop", New ContainerObjectDictionary(Me))(0)
                End If

                Return mobjConfigTop
            End Get
        End Property

        Public ReadOnly Property ColumnHeaderCollectionGroup() As ISPFColumnSetDictionary Implements IDTCSPFSession.ColumnHeaderCollectionGroup
            Get
                If mobjColumnHeaderCollectionGroup Is Nothing Then
                    mobjColumnHeaderCollectionGroup = New ISPFColumnSetDictionary(Me)
                End If

                Return mobjColumnHeaderCollectionGroup
            End Get
        End Property

        Protected Friend ReadOnly Property InterfaceDefList() As List(Of String)
            Get
                Return marrIDefList
            End Get

        End Property

        ''' <summary>
        ''' The Visual Style is a public variable used to store the VisualStyle being used
        ''' in the current instance of SPF
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property VisualStyle() As Integer Implements IDTCSPFSession.VisualStyle
            Get
                Return mintVisualStyle
            End Get
            Set(ByVal Value As Integer)
                ' Writes the shared field, which changes the style seen by every session, and then
                ' raises the shared event. The value is not range-checked here; StaticVisualStyle
                ' corrects it on read.
                mintVisualStyle = Value
                RaiseEvent OnControlStyleChanged()
            End Set
        End Property

        Public Shared ReadOnly Property StaticVisualStyle() As Integer
            Get
                ' Only 3 and 5 are accepted. Any other stored value is rewritten to 3 in the
                ' shared field, so the instance VisualStyle getter also reports 3 afterwards.
                If mintVisualStyle <> 3 _
                AndAlso mintVisualStyle <> 5 Then
                    mintVisualStyle = 3
                End If
                Return mintVisualStyle
            End Get
        End Property

        Private mobjDynamicValues As Dictionary(Of String, String)
        Public ReadOnly Property DynamicValues() As Dictionary(Of String, String) Implements IDTCSPFSession.DynamicValues
            Get
                ' Created on first access. It is filled only by ResolveDynamicValues, which never
                ' replaces an existing key.
                If mobjDynamicValues Is Nothing Then
                    mobjDynamicValues = New Dictionary(Of String, String)
                End If
                Return mobjDynamicValues
            End Get
        End Property

        ''' <summary>
        ''' Directory for the images
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property ImagesDir() As String Implements IDTCSPFSession.ImagesDir
            Get
                ' The value is cached only once it is non-empty. If the file has no images
                ' element, every access reads the file again. When the element is present, its dir
                ' attribute is required.
                If mstrImagesDir.Length = 0 Then
                    Dim strDLLDir As String = System.IO.Directory.GetCurrentDirectory()
                    ' Settings.xml is resolved one level above the process's current working
                    ' directory, not the assembly's directory. The result therefore depends on the
                    ' current directory at the time of first access.
                    Dim strSettingsPath As String = System.IO.Path.GetFullPath("../Settings.xml")
                    Dim doc As New Xml.XmlDocument()
                    ' With XmlResolver cleared, Load does not fetch external DTDs or entities
                    ' referenced by the file.
                    doc.XmlResolver = Nothing
                    doc.Load(strSettingsPath)
                    Dim imageNode As Xml.XmlNode = doc.SelectSingleNode("//images")
                    If (imageNode IsNot Nothing) Then
                        mstrImagesDir = System.IO.Path.GetFullPath(imageNode.Attributes("dir").Value)
                    End If
                End If
                Return mstrImagesDir
            End Get

        End Property
        Public Property MaximizeFileWindow() As Boolean Implements IDTCSPFSession.MaximizeFileWindow
            Get
                Return mblnMaximizeFileWindow
            End Get
            Set(ByVal Value As Boolean)
                mblnMaximizeFileWindow = Value
            End Set
        End Property

        ''' <summary>
        ''' Contains shortcut methods for the user
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ShortcutMethods() As Dictionary(Of String, List(Of ShortcutMethod)) Implements IDTCSPFSession.ShortcutMethods
            Get
                Return mobjShortcutMethods
            End Get
        End Property

        ''' <summary>
        ''' Relationship shortcuts for the user
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ShortcutRelations() As IDictionary(Of String, IList(Of ISPFShortcut)) Implements IDTCSPFSession.ShortcutRelations
            Get
                Return mobjShortcutRelations
            End Get
        End Property

        ''' <summary>
        ''' Determines if shortcuts are enabled for the user
        ''' </summary>
        ''' <remarks></remarks>
        Public Property ShortcutsEnabled() As Boolean Implements IDTCSPFSession.ShortcutsEnabled
            Get
                Return mblnShortcutsEnabled
            End Get
            Set(ByVal Value As Boolean)
                mblnShortcutsEnabled = Value
            End Set
        End Property

        ''' <summary>
        ''' Defines Shortcut Display Style
        ''' </summary>
        ''' <remarks></remarks>
        Public Property ShortcutDisplayStyle() As Integer Implements IDTCSPFSession.ShortcutDisplayStyle
            Get
                Return mintShortcutDisplayStyle
            End Get
            Set(ByVal Value As Integer)
                mintShortcutDisplayStyle = Value
            End Set
        End Property
        ''' <summary>
        ''' Defines the shortcut location on RHM
        ''' </summary>
        ''' <remarks></remarks>
        Public Property ShortcutLocation() As String Implements IDTCSPFSession.ShortcutLocation
            Get
                Return mstrShortcutLocation
            End Get
            Set(ByVal Value As String)
                mstrShortcutLocation = Value
            End Set
        End Property
        ''' <summary>
        ''' Collection of AccessibleModules.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Private mobjAccessibleModules As List(Of String)
        Public ReadOnly Property AccessibleModules() As List(Of String) Implements IDTCSPFSession.AccessibleModules
            Get
                Return mobjAccessibleModules
            End Get
        End Property
#End Region

#Region "User Preferences"

        ''' <summary>
        ''' Retrieve User Preference stored on the server for the given preference name.
        ''' </summary>
        ''' <param name="pstrName">The name of the user preference XmlElement to retrieve</param>
        ''' <returns>XmlNode containing te requested user preference. Nothing if the specified preference hasn't been stored yet.</returns>
        Public Function GetUserPreference(ByVal pstrName As String) As Xml.XmlNode Implements IDTCSPFSession.GetUserPreference
            ' Returns Nothing only when the user has no SPFUserUserOptions relationship. Otherwise
            ' it returns the stored child of Root with this name, or a new element that is not
            ' attached to the document. Edits to such a new element are not kept;
            ' UpdateUserPreferences stores them.
            Dim nodUserPreference As Xml.XmlNode = Nothing
            Dim objRel As IRel = User.IObject.GetEnd1Relationships().GetRel("SPFUserUserOptions", ExpandRelationSource.Auto)
            If objRel IsNot Nothing Then
                Dim objUserPref As IObject = objRel.GetEnd2()
                Dim strGUIPref As String = objUserPref.Interfaces("ISPFUserOptions").Properties("SPFUserGUIPreferences").DisplayValue

                Dim domainPref As New Xml.XmlDocument()
                domainPref.XmlResolver = Nothing
                If Not String.IsNullOrWhiteSpace(strGUIPref) Then
                    ' A blank stored preference string starts from an empty document. Non-blank
                    ' text must be well-formed XML, or LoadXml throws XmlException.
                    domainPref.LoadXml(strGUIPref)
                End If
                Dim preferenceNode As Xml.XmlNode = domainPref.SelectSingleNode("Root")
                If preferenceNode Is Nothing Then
                    preferenceNode = domainPref.AppendChild(domainPref.CreateElement("Root"))
                End If

                ' pstrName is used as an XPath relative to Root and, when nothing matches, as an
                ' element name, so it must be a valid XML name.
                nodUserPreference = preferenceNode.SelectSingleNode(pstrName)
                If nodUserPreference Is Nothing Then
                    nodUserPreference = domainPref.CreateElement(pstrName)
                End If
            End If

            Return nodUserPreference

        End Function

        ''' <summary>
        ''' Updates the user preferences by importing the given XML element into the XMLElement to be stored to the user.
        ''' This method doesn't save the new values to the server. If you want to save the values to the server after 
        ''' updating them then use SaveUserPreferences method or User.SaveUserPreferences.
        ''' </summary>
        ''' <param name="pnodXmlElement">Contains the new user preference values to be set for the user.</param>
        ''' <remarks>It should contain the root node name the same as the stack path of it's root in Reply/Container.</remarks>
        ''' <exception cref="System.ArgumentNullException">If pnodXmlElement is a null reference.</exception>
        Public Sub UpdateUserPreferences(ByVal pnodXmlElement As Xml.XmlElement) Implements IDTCSPFSession.UpdateUserPreferences

            ' Get the user preference record
            Dim objRel As IRel = User.IObject.GetEnd1Relationships().GetRel("SPFUserUserOptions", ExpandRelationSource.Auto)
            Dim objUserPref As IObject = Nothing
            ' When the relationship is not loaded, the preferences are fetched with
            ' RetrieveUserPrefOnly and read again from the server. Any failure is logged, and the
            ' update then silently does nothing.
            If objRel Is Nothing Then

                Try
                    ' Get the user preference from the server.
                    Dim request As ServerRequest = New ServerRequest(Me, "GetClientInfo")
                    request.AddQueryElement("RetrieveUserPrefOnly", "True")
                    request.Execute()

                    objUserPref = User.IObject.GetEnd1Relationships().GetRel("SPFUserUserOptions", ExpandRelationSource.Server).GetEnd2()
                Catch e As Exception
                    Tracing.Info(TracingTypes.Debug, "An exception occurred while retrieving user preference inside the current session (ID): " & Me.SessionID & ". Exception : " & e.Message)
                End Try
            Else
                objUserPref = objRel.GetEnd2()
            End If

            If objUserPref IsNot Nothing Then

                Dim domainPref As New Xml.XmlDocument()
                domainPref.XmlResolver = Nothing
                Dim strGUIPref As String = objUserPref.Interfaces("ISPFUserOptions").Properties("SPFUserGUIPreferences").DisplayValue

                If Not String.IsNullOrWhiteSpace(strGUIPref) Then
                    domainPref.LoadXml(objUserPref.Interfaces("ISPFUserOptions").Properties("SPFUserGUIPreferences").DisplayValue)
                End If
                ' Merge the stored user preference with the GUI preference
                Dim preferenceNode As Xml.XmlNode = domainPref.SelectSingleNode("Root")

                If (preferenceNode Is Nothing) Then
                    preferenceNode = domainPref.AppendChild(domainPref.CreateElement("Root"))
                End If

                ' Only the first existing child with the same name is removed before the imported
                ' copy is appended, so the new element ends up last under Root.
                Dim importedNode As Xml.XmlNode = preferenceNode.SelectSingleNode(pnodXmlElement.Name)

                If (importedNode IsNot Nothing) Then
                    preferenceNode.RemoveChild(importedNode)
                End If

                preferenceNode.AppendChild(domainPref.ImportNode(pnodXmlElement, True))

                ' The whole Root element is written back to the property in memory only. Nothing
                ' reaches the server until SaveUserPreferences runs.
                objUserPref.Interfaces("ISPFUserOptions").Properties("SPFUserGUIPreferences").DisplayValue = preferenceNode.OuterXml
            End If
        End Sub

        ''' <summary>
        ''' Saves the user preferences that were updated, to the server.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SaveUserPreferences() Implements IDTCSPFSession.SaveUserPreferences
            ' Save the user preference record.
            Dim objUserPref As IObject = User.IObject.GetEnd1Relationships().GetRel("SPFUserUserOptions", ExpandRelationSource.Auto).GetEnd2()

            ' Sends the whole user-options object, wrapped in a Container element, through the
            ' Loader API. The SPFUserUserOptions relationship must already exist.
            Dim request As New ServerRequest(Me, "Loader")
            Dim requestXML As New Xml.XmlDocument
            Dim container As Xml.XmlNode = CType(requestXML.CreateElement("Container"), Xml.XmlNode)
            container.AppendChild(requestXML.ImportNode(objUserPref.GetNode(), True))

            request.AddQueryElement(container)
            request.Execute()
        End Sub

        ''' <summary>
        ''' Resets the user options to the default values.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ResetUserPreferences() Implements IDTCSPFSession.ResetUserPreferences
            ' Defaults are applied in memory first because the save that follows persists whatever
            ' the current values are.
            ApplyDefaults()
            'set the default values, saving them to the server
            User.SaveUserPreferences()
        End Sub

#End Region

        ''' <summary>
        ''' Returns an object that can be used to pass query information
        ''' from the client to the server.
        ''' </summary>
        ''' <returns></returns>
        Public Function GetNode() As Xml.XmlNode Implements Xml.IHasXmlNode.GetNode
            Return GetNode(False)
        End Function

        ''' <summary>
        ''' Serializes the session state. The element order is fixed: SessionID, ApplyEffectivity,
        ''' both effectivity dates, ChgOBID, UseCreateConfigForQuery, IgnoreConfig, the query and
        ''' create configurations, Roles, ClientLocale and ClientMachineName. Booleans are written
        ''' as the text "True" or "False".
        ''' </summary>
        Public Function GetNode(ByVal pblnQuerySelectedConfigsOnly As Boolean) As Xml.XmlNode Implements IDTCSPFSession.GetNode
            Dim oSessionInfo As Xml.XmlNode
            Dim strApplyEffectivity As String
            Dim strUseCreateConfigForQuery As String
            Dim strIgnoreConfig As String
            Dim nodRoles As Xml.XmlElement

            If ApplyEffectivity Then
                strApplyEffectivity = "True"
            Else
                strApplyEffectivity = "False"
            End If

            If UseCreateConfigForQuery Then
                strUseCreateConfigForQuery = "True"
            Else
                strUseCreateConfigForQuery = "False"
            End If

            If IgnoreConfig Then
                strIgnoreConfig = "True"
            Else
                strIgnoreConfig = "False"
            End If

            oSessionInfo = Me.SPFConnection.GeneralXMLDocument.CreateElement("SessionInfo")

            oSessionInfo.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("SessionID")).InnerText = SessionID
            oSessionInfo.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("ApplyEffectivity")).InnerText = strApplyEffectivity

            ' Both date elements carry the same value. With no effectivity date they are still
            ' emitted, empty.
            If Not Me.EffectivityDate Is Nothing Then
                oSessionInfo.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("CurEffectivityDate")).InnerText = EffectivityDate.ToServerString()
                oSessionInfo.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("EffectivityDate")).InnerText = EffectivityDate.ToServerString()
            Else
                oSessionInfo.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("CurEffectivityDate"))
                oSessionInfo.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("EffectivityDate"))
            End If

            oSessionInfo.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("ChgOBID")).InnerText = ChgOBID
            oSessionInfo.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("UseCreateConfigForQuery")).InnerText = strUseCreateConfigForQuery
            oSessionInfo.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("IgnoreConfig")).InnerText = strIgnoreConfig

            ' Reads the field rather than the ConfigurationQuery property.
            ' pblnQuerySelectedConfigsOnly is passed through to the configuration's own GetNode.
            oSessionInfo.AppendChild(mobjConfigurationQuery.GetNode(SPFConfiguration.SPFConfigurationType.Query, pblnQuerySelectedConfigsOnly))
            oSessionInfo.AppendChild(Me.ConfigurationCreate.GetNode())

            nodRoles = CType(oSessionInfo.AppendChild(oSessionInfo.OwnerDocument.CreateElement("Roles")), Xml.XmlElement)

            ' Each role's object node is deep-copied under Roles.
            Dim objRoleEnumerator As IObjectEnumerator = RoleCollection.GetEnumerator
            While objRoleEnumerator.MoveNext
                nodRoles.AppendChild(oSessionInfo.OwnerDocument.ImportNode(objRoleEnumerator.Value.GetObjectNode(), True))
            End While


            ' The current culture's name is sent, for example "en-US".
            oSessionInfo.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("ClientLocale")).InnerText = System.Globalization.CultureInfo.CurrentCulture.Name
            oSessionInfo.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("ClientMachineName")).InnerText = Me.SPFConnection.HostName

            Return oSessionInfo
        End Function

        ''' <summary>
        ''' Extends the full session info with the original method name, the caller context, an
        ''' empty CalledFromDialog element and the user's SPFMaximumSQLLimit. All of these are
        ''' appended as children of the SessionInfo element itself.
        ''' </summary>
        Public Function GetNode(ByVal pstrOriginalMethodName As String) As Xml.XmlNode Implements IDTCSPFSession.GetNode
            Dim oSessionInfo As Xml.XmlElement
            Dim node As Xml.XmlElement

            node = CType(Me.GetNode(), Xml.XmlElement)
            oSessionInfo = CType(node.SelectSingleNode("/SessionInfo"), Xml.XmlElement)

            CType(node.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("OrigMethodName")), Xml.XmlElement).InnerText = pstrOriginalMethodName

            CType(node.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("UserName")), Xml.XmlElement).InnerText = Me.User.IObject.Name

            CType(node.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("CalledFrom")), Xml.XmlElement).InnerText = Me.SPFConnection.CalledFrom


            node.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("CalledFromDialog"))
            ' The user's current SPFMaximumSQLLimit as text, for example "200" after
            ' ApplyDefaults.
            CType(node.AppendChild(Me.SPFConnection.GeneralXMLDocument.CreateElement("CMaxSQLLimit")), Xml.XmlElement).InnerText = Me.User.SPFMaximumSQLLimit.ToString()

            Return node
        End Function

        '''******************************************************************************
        ''' <summary>
        ''' Resolves Dynamic Values on the server
        ''' </summary>
        '''******************************************************************************
        Public Sub ResolveDynamicValues(ByVal pobjValuesToResolve As List(Of String)) Implements IDTCSPFSession.ResolveDynamicValues
            ' A Nothing or empty list makes no server call.
            If pobjValuesToResolve IsNot Nothing AndAlso pobjValuesToResolve.Count > 0 Then

                Dim request As ServerRequest = New ServerRequest(Me, "ResolveConstantValue")

                ' 1. Create the request Element
                Dim objDoc As New Xml.XmlDocument()
                Dim objParent As Xml.XmlNode = objDoc.CreateElement("DynamicValues")

                pobjValuesToResolve.ForEach(Sub(x)
                                                Dim objNode As Xml.XmlElement = objDoc.CreateElement("Object")
                                                objNode.SetAttribute("Value", x)
                                                objParent.AppendChild(objNode)
                                            End Sub)

                request.AddQueryElement(objParent)

                ' 2. Call the server
                request.Execute()

                ' On failure DynamicValues is left unchanged.
                If Not request.HasExceptions() Then

                    ' 3. Populate the dictionary
                    Dim objReply As Xml.XmlNode = request.Response.SelectSingleNode("//ResolvedValues")

                    For Each objNode As Xml.XmlElement In objReply.ChildNodes
                        ' An entry needs both Key and Value. A key already in DynamicValues keeps
                        ' its earlier value, so repeated resolution never overwrites.
                        If objNode.HasAttribute("Key") AndAlso objNode.HasAttribute("Value") AndAlso Not DynamicValues.ContainsKey(objNode.Attributes("Key").Value) Then
                            DynamicValues.Add(objNode.Attributes("Key").Value, objNode.Attributes("Value").Value)
                        End If
                    Next
                End If
            End If
        End Sub

        '''******************************************************************************
        ''' <summary>
        ''' Gets the user's access level to an interface definition.
        ''' </summary>
        ''' <param name="pstrInterfaceDef"></param>
        ''' <param name="pstrConfig"></param>
        ''' <returns></returns>
        '''******************************************************************************
        Public Function GetUsersAccessToInterfaceDef(ByVal pstrInterfaceDef As String, ByVal pstrConfig As String) As InterfaceAccessLevel Implements IDTCSPFSession.GetUsersAccessToInterfaceDef
            Dim lngInterfaceAccessLevel As Object

            ' The key joins interface and configuration: "IPart" in configuration "CFG1" gives
            ' "IPart_CFG1". An absent key returns UnKnown, meaning the level has not been fetched
            ' yet.
            lngInterfaceAccessLevel = Me.InterfaceAccessLevels(pstrInterfaceDef & "_" & pstrConfig)
            If Not lngInterfaceAccessLevel Is Nothing Then
                Return CType(lngInterfaceAccessLevel, InterfaceAccessLevel)
            Else
                Return InterfaceAccessLevel.UnKnown
            End If
        End Function
        '''******************************************************************************
        ''' <summary>
        ''' Adds the interfaces returned for a query to the collection of interface
        ''' access levels.
        ''' </summary>
        ''' <param name="pelemInterfaces"></param>
        '''******************************************************************************
        Public Sub AddInterfaceAccessLevels(ByVal pelemInterfaces As Xml.XmlElement, ByVal pstrConfig As String) Implements IDTCSPFSession.AddInterfaceAccessLevels
            Dim nodInterface As Xml.XmlElement
            Dim lngAccessLevel As InterfaceAccessLevel

            ' Each child element's name is taken as the interface UID.
            For Each nodInterface In pelemInterfaces

                ' "ReadWrite" and "Read" map to their levels; any other Access value maps to None.
                ' An element without an Access attribute throws NullReferenceException.
                Select Case nodInterface.Attributes("Access").Value
                    Case "ReadWrite"
                        lngAccessLevel = InterfaceAccessLevel.ReadWrite
                    Case "Read"
                        lngAccessLevel = InterfaceAccessLevel.Read
                    Case Else
                        lngAccessLevel = InterfaceAccessLevel.None
                End Select

                ' Hashtable.Add throws on a duplicate key, so callers must send only interfaces
                ' not yet cached for this configuration, as GetMethodsAndRelations does.
                Me.InterfaceAccessLevels.Add(nodInterface.Name & "_" & pstrConfig, lngAccessLevel)
            Next
        End Sub


        ''' <summary>
        ''' Resets session and user options in memory only; ResetUserPreferences saves them
        ''' afterwards. ApplyCaseSensitivity, LookAhead, EdgeLookAheadOff, IgnoreConfig and the
        ''' shortcut settings are not reset here.
        ''' </summary>
        Private Sub ApplyDefaults()
            EffectivityDate = Nothing
            User.SPFWarningDialogCount = 100
            User.SPFMaximumSQLLimit = 200
            User.SPFInboxRefresh = 0
            User.UOMDisplaySet = Nothing
            PicklistItemDisplay = SPFSession.PicklistItemDisplayTypes.Name
            HyperlinkDestination = SPF.Client.Forms.SPFExpandRelType.NewWindow
            User.SPFNestedReferenceFileLevel = 1
            User.ISPFEmailUser.SPFUsersEmailFormat = ""
            User.ISPFEmailUser.SPFUsersEmailDigestDuration = 0
            User.NotificationType = "e1Email"
            User.ISPFEmailUser.SPFEmailConfigGroupInd = False

            ShowDescriptionInTreeview = True
            User.SPFShowHiddenFile = False
            SPFShowAlwaysUpdateReferenceDialog = True
            ForceUcaseInToolbar = False
            PrintFormVisual = False
            DisplayInternalNames = False
            GUIDisplayInternalNames = False
            AutoRefreshOnRHMClick = True
            AutoRefreshInbox = True
            CaseSensitive = False
            SuppressMultipleObjectQueryScope = False
            DisplayWindowPerConfig = False
            DestroyWindowsOnConfigChange = False
            AutoTabToDoList = False
            ModelessForms = False
            User.SPFExpandToOption = SPF.Client.Forms.SPFExpandRelType.NewWindow
            CascadeRHMenus = False
            PopPropGridOnRHMClick = True
            Dim objInterface As Schema.Model.IInterface = User.IObject.Interfaces("ISPFLoginUser")
            ' These three options are set by property name through the ISPFLoginUser interface,
            ' not through typed members of User.
            objInterface.Properties("SPFUserImplicitConfirmation").SetValue(False)
            objInterface.Properties("SPFUserExplicitClaim").SetValue(False)
            objInterface.Properties("SPFUserExclusiveClaim").SetValue(False)

            DomainDefaultContainers = Nothing

        End Sub
        '''******************************************************************************
        ''' <summary>
        ''' Forces a repaint.
        ''' </summary>
        '''******************************************************************************
        Public Sub OnDoParentRepaint() Implements IDTCSPFSession.OnDoParentRepaint
            RaiseEvent DoParentRepaint()
        End Sub
        '''******************************************************************************
        ''' <summary>
        ''' Gets the methods that will be displayed for rows of objects that are based
        ''' on a particular base object. Saves the current configuration on the object 
        ''' so that a QueryScope interface can be confirmed or denied easily.
        ''' </summary>
        ''' <param name="pobjBaseObject"></param>
        ''' <param name="pobjQueryConfig"></param>
        ''' <param name="pblnApplyWorkflowFilter"></param>
        '''******************************************************************************
        Public Sub GetMethodsAndRelations(ByVal pobjBaseObject As Schema.Interface.IObject, ByVal pobjQueryConfig As SPFConfiguration, ByVal pblnApplyWorkflowFilter As Boolean) Implements IDTCSPFSession.GetMethodsAndRelations
            ' Set first so that this call's requests use pobjQueryConfig. Nothing installs an
            ' empty query configuration, and the access-level keys then use an empty configuration
            ' string.
            Me.ConfigurationQuery = pobjQueryConfig
            Dim docResult As Xml.XmlDocument
            Dim nodInterfaces As Xml.XmlElement
            Dim objNewObjects As IObjectDictionary
            Dim objRequest As ServerRequest
            'Ticket 1T-004BE5
            Dim objConnection As SPFConnection = Me.SPFSessionCollection.SPFConnection
            Dim isCalledFrom As Boolean = objConnection IsNot Nothing AndAlso Not String.IsNullOrEmpty(objConnection.CalledFrom)
            Dim strCurrentConfig As String
            Dim strInterfaceDefUID As String
            Dim nodInterface As Xml.XmlElement
            Dim objChildElements As Xml.XmlElement
            Dim objChildObject As Schema.Interface.IObject

            ' When the connection has a CalledFrom context, the request is created with it.
            If isCalledFrom = True Then

                objRequest = Me.CreateRequest("GetObjAndRelsByOBID", objConnection.CalledFrom)
            Else

                objRequest = Me.CreateRequest("GetObjAndRelsByOBID")
            End If

            objRequest.AddQueryElement(pobjBaseObject.GetObjectNode())

            objRequest.AddQueryElement("LookAhead", Me.LookAhead.ToString())
            objRequest.AddQueryElement("ShowRelTimes", Me.ShowRelTimes.ToString())
            'Defect 1T-065F9B - Adding a parameter to call the server twice to get the 
            'versionable final/working icons appropriately both for version history as well. 
            objRequest.AddQueryElement("ApplyWFFilter", pblnApplyWorkflowFilter.ToString)
            'Identify the interfaces the user has not yet got an access level for
            'and load just those to the GetObjAndRelsByOBID
            'method to get all the interface specific data
            nodInterfaces = objRequest.Request.CreateElement("Interfaces")

            strCurrentConfig = ""
            If pobjQueryConfig Is Nothing = False Then
                strCurrentConfig = pobjQueryConfig.ConfigurationString
            End If

            ' Only interfaces with no cached access level for this configuration are sent. The
            ' reply therefore adds only new keys, and AddInterfaceAccessLevels never meets a
            ' duplicate.
            For Each objEntry As DictionaryEntry In pobjBaseObject.Interfaces
                strInterfaceDefUID = CType(objEntry.Value, Schema.Model.IInterface).InterfaceDefinitionUID
                If Me.GetUsersAccessToInterfaceDef(strInterfaceDefUID, strCurrentConfig) = InterfaceAccessLevel.UnKnown Then
                    nodInterface = CType(nodInterfaces.AppendChild(objRequest.Request.CreateElement(CType(objEntry.Value, Schema.Model.IInterface).InterfaceDefinitionUID)), System.Xml.XmlElement)
                End If
            Next

            objRequest.AddQueryElement(nodInterfaces)

            objRequest.Execute()
            docResult = objRequest.Response
            Me.AddInterfaceAccessLevels(CType(objRequest.Response.SelectSingleNode("Reply/Interfaces"), Xml.XmlElement), strCurrentConfig)
            objNewObjects = New SPF.Client.Schema.Collection.ObjectDictionary(Me)

            For Each objChildElements In docResult.SelectNodes("Reply/Container/*/IObject/parent::*")
                objChildObject = Nothing

                ' Returned objects are resolved in the base object's container when it has one,
                ' otherwise in the master collection. Objects found in neither are skipped.
                If pobjBaseObject.Container Is Nothing Then
                    objChildObject = Me.MasterCollection(objChildElements.SelectSingleNode("IObject/@OBID").Value)
                Else
                    objChildObject = pobjBaseObject.Container.Item(objChildElements.SelectSingleNode("IObject/@OBID").Value)
                End If

                If objChildObject Is Nothing = False Then
                    objChildObject.Refresh(objChildElements, pobjQueryConfig)

                    'Do not display relationships in the navigation page list.  Display
                    'the PageSide elements that the relationship connects.
                    If objChildObject.ClassDefinitionUID <> "Rel" Then
                        ' Relationship objects are refreshed but not added to the list.
                        objNewObjects.Add(objChildObject)
                    End If
                End If
            Next

            ' Every listed object gets the whole list, itself included, as its includes set. The
            ' set is cleared first so earlier results do not accumulate.
            Dim objEnumerator As IObjectEnumerator = objNewObjects.GetEnumerator
            While objEnumerator.MoveNext

                'Defect 1T-116D3C and Defect 1T-15F374

                objEnumerator.Value.IObject.GetIncludesObjects().Clear()

                objEnumerator.Value.IObject.GetIncludesObjects().AddRange(objNewObjects)

            End While

        End Sub

        Public Function IsObjectInCreateConfig(ByVal pobjObject As Schema.Interface.IObject) As Boolean Implements IDTCSPFSession.IsObjectInCreateConfig
            Dim blnIsInCreateConfig As Boolean = False
            Dim strObjectConfig As String
            Dim objConfigLevel As SPF.Client.Configuration.SPFConfigurationLevel
            Dim strCreateConfigError As String = ""

            ' An object is in the create configuration when its Config equals the UID of the last
            ' create level. With levels Plant then Area, only objects whose Config is Area's UID
            ' match. With no levels, only objects with a blank Config match.
            If ConfigurationCreate.Levels.Count > 0 Then
                objConfigLevel = CType(ConfigurationCreate.Levels.Item(ConfigurationCreate.Levels.Count - 1), SPFConfigurationLevel)
                strCreateConfigError = objConfigLevel.ConfigItem.UID

                'Ticket 1T-0054F8
                strObjectConfig = If(String.IsNullOrWhiteSpace(pobjObject.Config), String.Empty, pobjObject.Config)
                blnIsInCreateConfig = (strObjectConfig = strCreateConfigError)
            Else
                blnIsInCreateConfig = (String.IsNullOrWhiteSpace(pobjObject.Config))
            End If

            Return blnIsInCreateConfig
        End Function

        Public Function GetQueryConfigBehaviourFromString(ByVal pstrString As String) As QueryRequest.ConfigBehaviour Implements IDTCSPFSession.GetQueryConfigBehaviourFromString
            Dim configBehaviour As QueryRequest.ConfigBehaviour = QueryRequest.ConfigBehaviour.NullConfigQuery
            If String.IsNullOrEmpty(pstrString) Then
                pstrString = String.Empty
            End If

            ' Matching ignores case, and "IGNORECONFIGFILTER" always gives
            ' SelectedConfigsAndHigherConfigs. Any other text, including Nothing or empty, depends
            ' on QueryBySelectedConfigsOnly: off gives SelectedConfigsAndHigherConfigs, on gives
            ' SelectedQueryConfigsOnly.
            Dim queryString As String = pstrString.ToUpper()

            If (queryString = "NULLCONFIGQUERY") Then
                configBehaviour = QueryRequest.ConfigBehaviour.NullConfigQuery
            ElseIf (queryString = "IGNORECONFIGFILTER") Then
                configBehaviour = QueryRequest.ConfigBehaviour.SelectedConfigsAndHigherConfigs
            Else

                If Not Me.QueryBySelectedConfigsOnly Then
                    configBehaviour = QueryRequest.ConfigBehaviour.SelectedConfigsAndHigherConfigs
                Else
                    configBehaviour = QueryRequest.ConfigBehaviour.SelectedQueryConfigsOnly
                End If

            End If

            Return configBehaviour
        End Function


        Protected Friend Overridable Sub OnColumnHeadersRequired(ByVal e As SPF.Client.Schema.Model.ColumnHeadersRequiredEventArgs)
            RaiseEvent ColumnHeadersRequired(Me, e)
        End Sub

        Protected Overridable Sub OnClosing(ByRef args As CancelEventArgs)
            RaiseEvent Closing(Me, args)
        End Sub
        Protected Overridable Sub OnClose()
            'Raise an event that bubbles up through the container collection and connection object
            RaiseEvent Closed(Me)
        End Sub

        ''' <summary>
        ''' Closes the Session  
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub [Close]() Implements IDTCSPFSession.Close
            ' Closing handlers may set Cancel. Only if none does are the temp folder deleted, the
            ' whole session collection cleared and Closed raised, in that order.
            Dim args As New System.ComponentModel.CancelEventArgs(False)
            OnClosing(args)
            If Not args.Cancel Then
                DeleteCurrentSessionTempFolders()
                Me.SPFSessionCollection.Clear()
                OnClose()
            End If
        End Sub

        '''******************************************************************************
        ''' <summary>
        ''' Raises an event notifying any listeners that a relationship has been expanded
        ''' for a particular object and is ready to be displayed.
        ''' </summary>
        ''' <param name="pobjBaseObject"></param>
        ''' <param name="pobjRelation"></param>
        '''******************************************************************************
        Public Overridable Sub OnRelationshipExpand(ByVal pobjBaseObject As Schema.Interface.IObject, ByVal pobjRelation As Schema.Model.EdgeDefForRole) Implements IDTCSPFSession.OnRelationshipExpand
            RaiseEvent RelationshipExpanded(Me, pobjBaseObject, pobjRelation)

        End Sub

        '''******************************************************************************
        ''' <summary>
        ''' Raises an event notifying any listeners that a method has been called.
        ''' </summary>
        ''' <param name="pobjBaseObject"></param>
        ''' <param name="pobjMethod"></param>
        '''******************************************************************************
        Public Overridable Sub OnMethodInvoke(ByVal pobjBaseObject As Schema.Interface.IObject, ByVal pobjMethod As Schema.Model.SPFMethodForRole) Implements IDTCSPFSession.OnMethodInvoke
            RaiseEvent MethodInvoked(Me, pobjBaseObject, pobjMethod)
        End Sub
        '''******************************************************************************
        ''' <summary>
        ''' Raises an event notifying any listeners that new SPF objects have been 
        ''' retrieved.
        ''' </summary>
        ''' <param name="args"></param>
        '''******************************************************************************
        Protected Friend Overridable Sub OnNewObjects(ByVal args As SPF.Client.Schema.Model.BaseObjectsEventArgs)
            RaiseEvent NewObjects(Me, args)
        End Sub
        '''******************************************************************************
        ''' <summary>
        ''' Raises an event indicating that new base objects have been retrieved, and where
        ''' they were retrieved to.
        ''' </summary>
        ''' <param name="pobjBaseObjects"></param>
        '''******************************************************************************
        Public Sub ShowNewObjects(ByVal pobjBaseObjects As SPF.Client.Schema.Collection.IObjectDictionary) Implements IDTCSPFSession.ShowNewObjects
            Dim args As SPF.Client.Schema.Model.BaseObjectsEventArgs

            args = New SPF.Client.Schema.Model.BaseObjectsEventArgs(pobjBaseObjects)
            OnNewObjects(args)
        End Sub

        Public Function GetRelationshipDefinition(ByVal pstrRelDefUID As String) As IRelDef Implements IDTCSPFSession.GetRelationshipDefinition
            Dim robjRelDef As IRelDef = Nothing
            Dim objRelDef As IObject

            ' Lookup order is the client schema container, then the master collection, then the
            ' server in the "SCHEMA" domain. A definition found in either of the last two is added
            ' to the client schema, so later lookups stop at the first step. Returns Nothing if
            ' none has it.
            If Me.ClientSchema.Container.Contains(pstrRelDefUID) Then
                robjRelDef = CType(Me.ClientSchema.Container(pstrRelDefUID).Interfaces("IRelDef"), IRelDef)
            Else

                'Quickly check if it is already in the master collection before going
                'to the server
                objRelDef = Me.MasterCollection.GetByUID(pstrRelDefUID)
                If objRelDef IsNot Nothing Then
                    robjRelDef = CType(objRelDef.Interfaces("IRelDef"), IRelDef)
                    Me.ClientSchema.Container.Add(objRelDef)
                Else
                    objRelDef = GetObjectByUIDAndDomain(pstrRelDefUID, "SCHEMA")
                    If objRelDef IsNot Nothing Then
                        robjRelDef = CType(objRelDef.Interfaces("IRelDef"), IRelDef)
                        Me.ClientSchema.Container.Add(objRelDef)
                    End If
                End If
            End If

            Return robjRelDef
        End Function

        Public Sub DeleteCurrentSessionTempFolders() Implements IDTCSPFSession.DeleteCurrentSessionTempFolders
            ' The session's temporary files live in a folder named after the session ID, under the
            ' user's temp path.
            Dim oTempFolder As New System.IO.DirectoryInfo(System.IO.Path.Combine(System.IO.Path.GetTempPath, SessionID))
            Try
                If oTempFolder.Exists Then
                    oTempFolder.Delete(True)
                End If
            Catch ex As UnauthorizedAccessException
                Tracing.Info(TracingTypes.Debug, "Some of the files in the Temp folder" & SessionID & " are read only. Exception : " & ex.Message)
                ' A recursive Delete fails on read-only files. The fallback lists the folder and
                ' all of its subfolders parent-first, then walks the list backwards, so the
                ' deepest folders are removed before their parents.
                Dim lobjArraylist As New ArrayList()
                lobjArraylist.Add(oTempFolder)
                GetAllSubDirectories(oTempFolder, lobjArraylist)
                For i As Integer = lobjArraylist.Count - 1 To 0 Step -1
                    DeleteEachDirectory(CType(lobjArraylist(i), System.IO.DirectoryInfo))
                Next
            Catch ex As Exception
                ' Any other failure is only logged, and closing the session continues.
                Tracing.Info(TracingTypes.Debug, "An exception occurred while deleting the contents inside the current session (ID): " & SessionID & ". Exception : " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Adds subfolders in pre-order: each folder comes before its own subfolders in the list,
        ''' which is what the backward walk depends on.
        ''' </summary>
        Private Sub GetAllSubDirectories(ByVal pobjDirectoryInfo As System.IO.DirectoryInfo, ByRef lobjArraylist As ArrayList)
            Tracing.Info(TracingTypes.Debug, "Getting all the Sub Directories inside the parent directory in temp folder : " & pobjDirectoryInfo.FullName)
            If pobjDirectoryInfo.GetDirectories.Length > 0 Then
                For Each pobjSubdirectory As System.IO.DirectoryInfo In pobjDirectoryInfo.GetDirectories
                    lobjArraylist.Add(pobjSubdirectory)
                    GetAllSubDirectories(pobjSubdirectory, lobjArraylist)
                Next
            End If
        End Sub

        Private Sub DeleteEachDirectory(ByVal pobjSubDirectory As System.IO.DirectoryInfo)
            Try
                ' Only files directly in this folder have the read-only flag cleared, because its
                ' subfolders were already removed earlier in the backward walk. Failures are
                ' logged per folder so the walk continues.
                For Each pobjFileInfo As System.IO.FileInfo In pobjSubDirectory.GetFiles()
                    pobjFileInfo.IsReadOnly = False
                Next
                pobjSubDirectory.Delete(True)
            Catch ex As Exception
                Tracing.Info(TracingTypes.Debug, "An exception occurred while deleting the contents inside the current session (ID): " & SessionID & ". Exception : " & ex.Message)
            End Try
        End Sub


        Public Function CreateRequest(ByVal pstrServerAPI As String) As ServerRequest Implements IDTCSPFSession.CreateRequest
            Return New ServerRequest(Me, pstrServerAPI)
        End Function
        ''' <summary>
        ''' Creates the request with the caller context, component type None and False for the last
        ''' argument.
        ''' </summary>
        Public Function CreateRequest(ByVal pstrServerAPI As String, ByVal pstrCalledFrom As String) As ServerRequest Implements IDTCSPFSession.CreateRequest
            Return New ServerRequest(Me, pstrServerAPI, pstrCalledFrom, SPF.Client.Forms.SPFComponentType.None, False)
        End Function

#Region " Query Methods "

        '''******************************************************************************
        ''' <summary>
        ''' Gets the object based on it's OBID.
        ''' </summary>
        ''' <param name="pstrOBID"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Preconditions:
        '''   pstrOBID &lt;&gt; ""
        ''' </remarks>
        '''******************************************************************************
        Public Function GetObjectByOBID(ByVal pstrOBID As String) As Schema.Interface.IObject Implements IDTCSPFSession.GetObjectByOBID
            Return GetObjectByOBID(pstrOBID, "")
        End Function

        Public Function GetObjectByOBID(ByVal pstrOBID As String, ByVal pstrDomainUID As String) As Schema.Interface.IObject Implements IDTCSPFSession.GetObjectByOBID
            Return GetObjectByOBID(pstrOBID, pstrDomainUID, Nothing)
        End Function

        Public Function GetObjectByOBID(ByVal pstrOBID As String, ByVal pstrDomainUID As String, ByVal pobjContainer As ContainerObjectDictionary) As Schema.Interface.IObject Implements IDTCSPFSession.GetObjectByOBID
            Return GetObjectByOBID(pstrOBID, pstrDomainUID, True, pobjContainer)
        End Function

        ''' <summary>
        ''' The shorter overloads default to no domain, a new container and icon retrieval on.
        ''' DomainUID is sent only when non-empty.
        ''' </summary>
        Public Function GetObjectByOBID(ByVal pstrOBID As String, ByVal pstrDomainUID As String, ByVal pblnGetIconName As Boolean, ByVal pobjContainer As ContainerObjectDictionary) As Schema.Interface.IObject Implements IDTCSPFSession.GetObjectByOBID
            Dim robjReturnObject As Schema.Interface.IObject = Nothing

            'Build the server request
            Dim objServerRequest As ServerRequest
            objServerRequest = Me.CreateRequest("GetObjByOBID")

            Dim docCriteria As New Xml.XmlDocument
            Dim elemCriteria As Xml.XmlElement = docCriteria.CreateElement("Object")

            elemCriteria.SetAttribute("OBID", pstrOBID)
            If pstrDomainUID <> "" Then
                elemCriteria.SetAttribute("DomainUID", pstrDomainUID)
            End If

            'Add the criteria we are going to ask for.
            objServerRequest.AddQueryElement(elemCriteria)
            objServerRequest.AddQueryElement("RetrieveIconName", pblnGetIconName.ToString)
            objServerRequest.Execute()

            ' A server exception yields Nothing rather than an exception.
            If objServerRequest.HasExceptions() = False Then
                Dim objResults As ObjectDictionary = Nothing

                ' Without a container the reply is instantiated through the master collection;
                ' with one, into that container only.
                If pobjContainer Is Nothing Then
                    objResults = Me.InstantiateContainer(objServerRequest.Response.SelectSingleNode("/Reply/Container"))
                Else
                    objResults = Me.InstantiateObjectsInToContainer(pobjContainer, objServerRequest.Response.SelectSingleNode("/Reply/Container").ChildNodes)
                End If

                'Set the return value to the first item (should be the only item.)
                robjReturnObject = objResults.ItemByObid(pstrOBID)
            End If

            Return robjReturnObject

        End Function

        Public Function ExecuteQueryByOBIDs(ByRef pobjQueryResult As QueryResult, ByVal pobjQueryConfig As SPFConfiguration) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.ExecuteQueryByOBIDs
            Dim objObjColl As New SPF.Client.Schema.Collection.ObjectDictionary(Me)
            Dim objServerRequest As ServerRequest
            Dim docXML As Xml.XmlDocument
            Dim requestElement As Xml.XmlNode
            Dim objKeyValuePair As KeyValuePair(Of String, String)
            Dim containerElement As Xml.XmlElement
            Dim blnQueryHasItems As Boolean
            Dim oStructColl As StructuredObjectCollection
            Dim oStruct As StructuredObject

            ' The NullConfigQuery flag is copied from the request that produced pobjQueryResult,
            ' so the follow-up fetch uses the same configuration mode.
            objServerRequest = New ServerRequest(Me, "GetObjsByOBID")

            'For use later, set null config base on request used to generate the QueryResult
            Me.SetUpServerReq(objServerRequest, pobjQueryResult.ServerRequest.Request)

            Me.ConfigurationQuery = pobjQueryConfig

            docXML = New Xml.XmlDocument
            requestElement = docXML.CreateElement("Objects")
            blnQueryHasItems = False

            ' Each query item maps an OBID to its DomainUID.
            For Each objKeyValuePair In pobjQueryResult.QueryItems
                blnQueryHasItems = True
                containerElement = docXML.CreateElement("Object")
                containerElement.SetAttribute("OBID", objKeyValuePair.Key)
                containerElement.SetAttribute("DomainUID", objKeyValuePair.Value)
                requestElement.AppendChild(containerElement)
            Next

            objServerRequest.AddQueryElement(requestElement)

            ' With no query items the server is not called and an empty dictionary is returned.
            If blnQueryHasItems Then

                'Call the server
                objServerRequest.Execute()

                If objServerRequest.HasExceptions() = False Then

                    'Add each StructureObject from the Reply/Container node to the IObjectDictionary
                    oStructColl = Me.InstantiateContainer(objServerRequest.Response.SelectSingleNode("/Reply/Container")).GetStructure()

                    ' Only the children of the first returned structure are collected, each object
                    ' once.
                    oStruct = oStructColl.Item(0)

                    'Add the children of the first structured object.
                    For Each childStruct As StructuredObject In oStruct.Children

                        If objObjColl.Contains(childStruct.IObject) = False Then
                            objObjColl.Add(childStruct.IObject)
                        End If

                    Next
                Else
                    ' Server failures are thrown here, unlike the single-object lookups, which
                    ' return Nothing.
                    Throw objServerRequest.GetFailureException()
                End If
            End If

            Return objObjColl

        End Function

        '''******************************************************************************
        ''' <summary>
        ''' Gets an object by name.  If the interface is not scoped by object type,
        ''' the type is needed.
        ''' </summary>
        ''' <param name="pstrName"></param>
        ''' <param name="pstrInterfaceDefUID"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Preconditions:
        '''   The result must belong to the interface defintion.
        ''' </remarks>
        '''******************************************************************************
        Public Function GetObjectByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String) As Schema.Interface.IObject Implements IDTCSPFSession.GetObjectByName

            Return GetObjectByName(pstrName, pstrInterfaceDefUID, Nothing)

        End Function
        '''******************************************************************************
        ''' <summary>
        ''' Gets an object by name.  If the interface is not scoped by object type,
        ''' the type is needed.
        ''' </summary>
        ''' <param name="pstrName"></param>
        ''' <param name="pstrInterfaceDefUID"></param>
        ''' <param name="pobjContainer"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Preconditions:
        '''   The result must belong to the interface defintion.
        ''' </remarks>
        '''******************************************************************************
        Public Function GetObjectByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pobjContainer As ContainerObjectDictionary) As Schema.Interface.IObject Implements IDTCSPFSession.GetObjectByName
            Dim robjObject As Schema.Interface.IObject = Nothing
            Dim objResults As SPF.Client.Schema.Collection.IObjectDictionary

            Dim request As QueryRequest
            Dim result As QueryResult

            request = New QueryRequest(Me, False, "", "", False)
            request.AddQueryInterface(pstrInterfaceDefUID)
            request.AddQueryProperty("Name", pstrName)
            ' Only one row is requested. The result is then filtered to an object that carries the
            ' interface, and Nothing is returned if the row lacks it or no row came back.
            request.AddMaxToRetrieve(1)
            result = request.ExecuteQuery()

            objResults = Nothing

            If pobjContainer Is Nothing Then
                objResults = result.IObjectDictionary
            Else
                objResults = result.Item(pobjContainer)
            End If

            If objResults IsNot Nothing AndAlso objResults.Count > 0 Then
                Dim objChildObject As IObjectEnumerator = objResults.GetEnumerator
                While objChildObject.MoveNext

                    If objChildObject.Value.IObject.Interfaces.Contains(pstrInterfaceDefUID) Then
                        robjObject = objChildObject.Value.IObject
                        Exit While
                    End If
                End While
            End If

            Return robjObject
        End Function

        ''' <summary>
        ''' Retrieves objects that match the criteria into a new container.
        ''' </summary>
        ''' <param name="pstrName">Name of the object</param>
        ''' <param name="pstrInterfaceDefUID">UID of the interface definition from which the results belong.</param>
        ''' <returns>Returns IObjectDictionary, containing the query output</returns>
        ''' <remarks>Preconditions: The result must belong to the interface defintion.</remarks>
        Public Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.GetObjectsByName
            Return GetObjectsByName(pstrName, pstrInterfaceDefUID, Nothing)
        End Function


        ''' <summary>
        ''' Retrieves objects that match the criteria into an existing container.
        ''' </summary>
        ''' <param name="pstrName">Name of the object</param>
        ''' <param name="pstrInterfaceDefUID">UID of the interface definition from which the results belong.</param>
        ''' <param name="pobjContainer">Existing container into which the retrieved objects are placed.</param>
        ''' <returns>IObjectDictionary, containing the query output</returns>
        ''' <remarks>Preconditions: The result must belong to the interface defintion.</remarks>
        Public Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pobjContainer As ContainerObjectDictionary) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.GetObjectsByName
            Return GetObjectsByName(pstrName, pstrInterfaceDefUID, "", "", pobjContainer)
        End Function

        ''' <summary>
        ''' Retrieves objects that match the criteria into a new container.
        ''' </summary>
        ''' <param name="pstrName">Name of the object</param>
        ''' <param name="pstrInterfaceDefUID">UID of the interface definition from which the results belong.</param>
        ''' <param name="pstrColumnSetName">Name of the column set for the interface on the server.</param>
        ''' <param name="pstrMethodUID">UID of the server method executed to get the results.</param>
        ''' <returns>IObjectDictionary, containing the query output</returns>
        Public Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.GetObjectsByName
            Return GetObjectsByName(pstrName, pstrInterfaceDefUID, pstrColumnSetName, pstrMethodUID, Nothing)
        End Function


        ''' <summary>
        ''' Retrieves objects that match the criteria into an existing container.
        ''' </summary>
        ''' <param name="pstrName">Name of the object</param>
        ''' <param name="pstrInterfaceDefUID">UID of the interface definition from which the results belong</param>
        ''' <param name="pstrColumnSetName">Name of the column set for the interface on the server.</param>
        ''' <param name="pstrMethodUID">UID of the server method executed to get the results.</param>
        ''' <param name="pobjContainer">Existing container into which the retrieved objects are placed.</param>
        ''' <returns>IObjectDictionary, containing the query output</returns>
        ''' <remarks>Preconditions: The result must belong to the interface defintion.</remarks>
        Public Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pobjContainer As ContainerObjectDictionary) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.GetObjectsByName
            Return GetObjectsByName(pstrName, pstrInterfaceDefUID, pstrColumnSetName, pstrMethodUID, "", False, pobjContainer)
        End Function

        ''' <summary>
        ''' Retrieves objects that match the criteria into an existing container.
        ''' </summary>
        ''' <param name="pstrName">Name of the object</param>
        ''' <param name="pstrInterfaceDefUID">UID of the interface definition from which the results belong</param>
        ''' <param name="pstrColumnSetName">Name of the column set for the interface on the server.</param>
        ''' <param name="pstrMethodUID">UID of the server method executed to get the results.</param>
        ''' <param name="pstrQueryPropComparison">Properties to be used for the query</param>
        ''' <param name="pblnRestrictToMaxLimit">If True, results will not be restricted by the query limit.</param>
        ''' <returns>IObjectDictionary, containing the query output</returns>
        ''' <remarks>Preconditions: The result must belong to the interface defintion.</remarks>
        Public Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pblnRestrictToMaxLimit As Boolean) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.GetObjectsByName
            Return GetObjectsByName(pstrName, pstrInterfaceDefUID, pstrColumnSetName, pstrMethodUID, pstrQueryPropComparison, pblnRestrictToMaxLimit, Nothing)
        End Function

        ''' <summary>
        ''' Retrieves objects that match the criteria into an existing container.
        ''' </summary>
        ''' <param name="pstrName">Name of the object</param>
        ''' <param name="pstrInterfaceDefUID">UID of the interface definition from which the results belong.</param>
        ''' <param name="pstrColumnSetName">Name of the column set for the interface on the server.</param>
        ''' <param name="pstrMethodUID">UID of the server method executed to get the results.</param>
        ''' <param name="pstrQueryPropComparison">Properties to be used for the query</param>
        ''' <param name="pblnRestrictToMaxLimit">If True, results will not be restricted by the query limit.</param>
        ''' <param name="pobjContainer">Existing container into which the retrieved objects are placed.</param>
        ''' <returns>IObjectDictionary, containing the query output</returns>
        ''' <remarks>Preconditions: The result must belong to the interface defintion.</remarks>
        Public Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pblnRestrictToMaxLimit As Boolean, ByVal pobjContainer As ContainerObjectDictionary) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.GetObjectsByName
            Dim robjObjects As SPF.Client.Schema.Collection.IObjectDictionary

            Dim request As QueryRequest
            Dim result As QueryResult

            request = New QueryRequest(Me, False, pstrColumnSetName, pstrMethodUID, pblnRestrictToMaxLimit)

            request.AddQueryInterface(pstrInterfaceDefUID)
            ' The Name criterion is always added, even when pstrName is empty. The
            ' NameAndDescription overloads add it only when it is non-empty.
            request.AddQueryProperty("Name", pstrName)

            ' Extra criteria are passed as a single string to AddQueryPropertyWithCriteria, and
            ' only when non-empty.
            If Not pstrQueryPropComparison = "" Then
                request.AddQueryPropertyWithCriteria(pstrQueryPropComparison)
            End If

            result = request.ExecuteQuery()

            robjObjects = Nothing

            If pobjContainer Is Nothing Then
                robjObjects = result.IObjectDictionary
            Else
                robjObjects = result.Item(pobjContainer)
            End If

            Return robjObjects
        End Function
        ''' <summary>
        ''' Retrieves objects that match the criteria into an existing container.
        ''' </summary>
        ''' <param name="pstrName">Name of the object</param>
        ''' <param name="pstrInterfaceDefUID">UID of the interface definition from which the results belong</param>
        ''' <param name="pstrDescription">Description of the object</param>
        ''' <param name="pstrColumnSetName">Name of the column set for the interface on the server.</param>
        ''' <param name="pstrMethodUID">UID of the server method executed to get the results.</param>
        ''' <param name="pobjContainer">The existing container into which the retrieved objects are palced..</param>
        ''' <returns>IObjectDictionary, containing the query output</returns>
        ''' <remarks>Preconditions: The result must belong to the interface defintion.</remarks>
        Public Function GetObjectsByNameAndDescription(ByVal pstrName As String, ByVal pstrDescription As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pobjContainer As ContainerObjectDictionary) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.GetObjectsByNameAndDescription
            Return Me.GetObjectsByNameAndDescription(pstrName, pstrDescription, pstrInterfaceDefUID, pstrColumnSetName, pstrMethodUID, String.Empty, False, pobjContainer)
        End Function


        ''' <summary>
        ''' Retrieves objects that match the criteria into an existing container.
        ''' </summary>
        ''' <param name="pstrName"></param>
        ''' <param name="pstrDescription"></param>
        ''' <param name="pstrInterfaceDefUID"></param>
        ''' <param name="pstrColumnSetName"></param>
        ''' <param name="pstrMethodUID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetObjectsByNameAndDescription(ByVal pstrName As String, ByVal pstrDescription As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.GetObjectsByNameAndDescription
            Return Me.GetObjectsByNameAndDescription(pstrName, pstrDescription, pstrInterfaceDefUID, pstrColumnSetName, pstrMethodUID, String.Empty, False, Nothing)
        End Function
        ''' <summary>
        ''' Retrieves objects that match the criteria into an existing container.
        ''' </summary>
        ''' <param name="pstrName">Name of the object</param>
        ''' <param name="pstrDescription">Description of the object</param>
        ''' <param name="pstrInterfaceDefUID">UID of the interface definition from which the results belong</param>
        ''' <param name="pstrColumnSetName">Name of the column set for the interface on the server.</param>
        ''' <param name="pstrMethodUID">UID of the server method executed to get the results.</param>
        ''' <param name="pstrQueryPropComparison">Properties to be used for the query</param>
        ''' <param name="pblnRestrictToMaxLimit">If True, results will not be restricted by the query limit.</param>
        ''' <param name="pobjContainer">The existing container into which the retrieved objects are palced.</param>
        ''' <returns>IObjectDictionary, containing the query output</returns>
        ''' <remarks>Preconditions: The result must belong to the interface defintion.</remarks>
        Public Function GetObjectsByNameAndDescription(ByVal pstrName As String, ByVal pstrDescription As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pblnRestrictToMaxLimit As Boolean, ByVal pobjContainer As ContainerObjectDictionary) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.GetObjectsByNameAndDescription
            Dim robjObjects As SPF.Client.Schema.Collection.IObjectDictionary

            Dim request As QueryRequest
            Dim result As QueryResult

            request = New QueryRequest(Me, False, pstrColumnSetName, pstrMethodUID, pblnRestrictToMaxLimit)

            request.AddQueryInterface(pstrInterfaceDefUID)

            ' Each criterion is optional. With name, description and extra criteria all empty, the
            ' query is on the interface alone.
            If Not pstrName = "" Then
                request.AddQueryProperty("Name", pstrName)
            End If

            If Not pstrQueryPropComparison = "" Then
                request.AddQueryPropertyWithCriteria(pstrQueryPropComparison)
            End If

            If Not pstrDescription = "" Then
                request.AddQueryProperty("Description", pstrDescription)
            End If

            result = request.ExecuteQuery()

            robjObjects = Nothing

            If pobjContainer Is Nothing Then
                robjObjects = result.IObjectDictionary
            Else
                robjObjects = result.Item(pobjContainer)
            End If

            Return robjObjects
        End Function


        ''' <param name="pblnCountOnly">To determine whether to query to count the number of objects instead of returning the objects themselves. If True,
        ''' the server will do a count(objects) and return an Integer indicating this.  No objects are returned if pblnCountOnly is True.</param>
        ''' <param name="pstrName">The name of the objects to be queried for</param>
        ''' <param name="pstrInterfaceName">The interface for which to queried for</param>
        ''' <param name="pstrColumnSetName"></param>
        ''' <param name="pstrMethodUID"></param>
        ''' <param name="pstrQueryPropComparison"></param>
        ''' <param name="pblnRestrictToMaxLimit"></param>
        ''' <param name="pobjConfigBehaviour"></param>
        ''' <param name="pobjGUIItem">SPFGUIAccessItem</param>
        Public Function MultiConfigGetObjectsByName(ByVal pblnCountOnly As Boolean, _
                                                    ByVal pstrName As String, _
                                                    ByVal pstrInterfaceName As String, _
                                                    ByVal pstrColumnSetName As String, _
                                                    ByVal pstrMethodUID As String, _
                                                    ByVal pstrQueryPropComparison As String, _
                                                    ByVal pblnRestrictToMaxLimit As Boolean, _
                                                    ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, _
                                                    ByVal pobjGUIItem As ISPFGUIAccessControl) As MultiConfigQueryResult Implements IDTCSPFSession.MultiConfigGetObjectsByName
            Dim request As QueryRequest
            Dim result As MultiConfigQueryResult

            request = New QueryRequest(Me, pblnCountOnly, pstrColumnSetName, pstrMethodUID, pblnRestrictToMaxLimit, pobjGUIItem, pobjConfigBehaviour)

            request.AddQueryInterface(pstrInterfaceName)
            request.AddQueryProperty("Name", pstrName)

            If Not pstrQueryPropComparison = "" Then
                request.AddQueryPropertyWithCriteria(pstrQueryPropComparison)
            End If

            result = request.ExecuteMultiConfigQuery()
            Return result

        End Function

        ''' <param name="pblnCountOnly">To determine whether to query to count the number of objects instead of returning the objects themselves. If True,
        ''' the server will do a count(objects) and return an Integer indicating this.  No objects are returned if pblnCountOnly is True.</param>
        ''' <param name="pstrName">The name of the objects to be queried for</param>
        ''' <param name="pstrInterfaceName">The interface for which to queried for</param>
        ''' <param name="pstrColumnSetName"></param>
        ''' <param name="pstrMethodUID"></param>
        ''' <param name="pstrQueryPropComparison"></param>
        ''' <param name="pblnRestrictToMaxLimit"></param>
        ''' <param name="pobjConfigBehaviour"></param>
        ''' <param name="pobjGUIItem">SPFGUIAccessItem</param>
        ''' <param name="pblnApplyCaseSensitivity"></param>
        Public Function MultiConfigGetObjectsByName(ByVal pblnCountOnly As Boolean, _
                                                    ByVal pstrName As String, _
                                                    ByVal pstrInterfaceName As String, _
                                                    ByVal pstrColumnSetName As String, _
                                                    ByVal pstrMethodUID As String, _
                                                    ByVal pstrQueryPropComparison As String, _
                                                    ByVal pblnRestrictToMaxLimit As Boolean, _
                                                    ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, _
                                                    ByVal pobjGUIItem As ISPFGUIAccessControl, _
                                                    ByVal pblnApplyCaseSensitivity As Boolean) As MultiConfigQueryResult Implements IDTCSPFSession.MultiConfigGetObjectsByName

            ' ApplyCaseSensitivity is a session-wide flag read while the query runs. It is
            ' therefore overridden only for this call and restored in Finally, even when the query
            ' throws.
            Dim blnOldCaseSensitivity As Boolean = Me.ApplyCaseSensitivity
            Try
                Me.ApplyCaseSensitivity = pblnApplyCaseSensitivity
                Return MultiConfigGetObjectsByName(pblnCountOnly, pstrName, pstrInterfaceName, _
                                                    pstrColumnSetName, pstrMethodUID, pstrQueryPropComparison, _
                                                    pblnRestrictToMaxLimit, pobjConfigBehaviour, pobjGUIItem)
            Finally
                Me.ApplyCaseSensitivity = blnOldCaseSensitivity
            End Try
        End Function

        ''' <summary>
        ''' Retrieve the objects that match the criteria from multiple configs. If pblnCountOnly is set to true, 
        ''' this method returns the count of the objects/relationships that matched the criteria. 
        ''' </summary>
        ''' <param name="pblnCountOnly">To determine whether to query to count the number of objects instead of returning the objects themselves. If True,
        ''' the server will do a count(objects) and return an Integer indicating this.  No objects are returned if pblnCountOnly is True.</param>
        ''' <param name="pstrName">The name of the objects to be retrieved.</param>
        ''' <param name="pstrDescription">The description of the objects to be retrieved.</param>
        ''' <param name="pstrInterfaceName">The name of the interface from which the objects are to be retrieved.</param>
        ''' <param name="pstrColumnSetName">The name of the column set containing column items for the requested properties.</param>
        ''' <param name="pstrMethodUID">The UID of the server side method to be executed against the query results.</param>
        ''' <param name="pstrQueryPropComparison">The additional properties for the query command.</param>
        ''' <param name="pblnRestrictToMaxLimit">True to honour the restriction of maximum objects to be retieved in a query.False to ignore the restriction.</param>
        ''' <param name="pobjConfigBehaviour">The configuration behavior enum for the query.</param>
        ''' <param name="pobjGUIItem">Item that contains the access control for GUI objects.</param>
        ''' <param name="pblnApplyCaseSensitivity">True to enable case sensitivity and False to disable case sensitivity.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function MultiConfigGetObjectsByNameAndDescription(ByVal pblnCountOnly As Boolean, _
                                                               ByVal pstrName As String, _
                                                               ByVal pstrDescription As String, _
                                                               ByVal pstrInterfaceName As String, _
                                                               ByVal pstrColumnSetName As String, _
                                                               ByVal pstrMethodUID As String, _
                                                               ByVal pstrQueryPropComparison As String, _
                                                               ByVal pblnRestrictToMaxLimit As Boolean, _
                                                               ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, _
                                                               ByVal pobjGUIItem As ISPFGUIAccessControl, _
                                                               ByVal pblnApplyCaseSensitivity As Boolean) As MultiConfigQueryResult Implements IDTCSPFSession.MultiConfigGetObjectsByNameAndDescription

            ' Overrides and restores ApplyCaseSensitivity around the query, exactly as in
            ' MultiConfigGetObjectsByName.
            Dim blnOldCaseSensitivity As Boolean = Me.ApplyCaseSensitivity
            Try
                Me.ApplyCaseSensitivity = pblnApplyCaseSensitivity
                Dim request As QueryRequest
                Dim result As MultiConfigQueryResult

                request = New QueryRequest(Me, pblnCountOnly, pstrColumnSetName, pstrMethodUID, pblnRestrictToMaxLimit, pobjGUIItem, pobjConfigBehaviour)

                request.AddQueryInterface(pstrInterfaceName)

                If Not pstrName = "" Then
                    request.AddQueryProperty("Name", pstrName)
                End If

                If Not pstrQueryPropComparison = "" Then
                    request.AddQueryPropertyWithCriteria(pstrQueryPropComparison)
                End If

                If Not pstrDescription = "" Then
                    request.AddQueryProperty("Description", pstrDescription)
                End If

                result = request.ExecuteMultiConfigQuery()
                Return result
            Finally
                Me.ApplyCaseSensitivity = blnOldCaseSensitivity
            End Try
        End Function

        Public Sub ExecuteMulticonfigQueryByOBIDs(ByRef pobjQueryResult As MultiConfigQueryResult) Implements IDTCSPFSession.ExecuteMulticonfigQueryByOBIDs
            Me.ExecuteMulticonfigQueryByOBIDs(pobjQueryResult, Nothing)
        End Sub

        Public Sub ExecuteMulticonfigQueryByOBIDs(ByRef pobjQueryResult As MultiConfigQueryResult, ByVal pstrColumnSetUID As String) Implements IDTCSPFSession.ExecuteMulticonfigQueryByOBIDs
            Dim request As ServerRequest
            Dim docXML As Xml.XmlDocument
            Dim requestElement As Xml.XmlElement
            Dim blnQueryHasItems As Boolean
            Dim objConfig As Configuration.SPFConfiguration

            ' The NullConfigQuery flag is copied from the request that produced the result.
            request = New ServerRequest(Me, "GetObjsByOBID")
            blnQueryHasItems = False

            'For use later, set null config base on request used to generate the MultiConfigQueryResult
            Me.SetUpServerReq(request, pobjQueryResult.ServerRequest.Request)

            ' One Objects element is built per existing structure, headed by that structure's
            ' first object. Only query items whose QueryConfig equals that object's configuration
            ' display are listed, so each item is fetched under its own configuration.
            For i As Integer = 0 To pobjQueryResult.Structures.Count - 1
                Dim oStruct As Schema.Model.StructuredObject = CType(pobjQueryResult.Structures(i), StructuredObjectCollection)(0)
                objConfig = CType(oStruct.IObject.Interfaces("ISPFConfigurationItem"), ISPFConfigurationItem).GetSPFConfiguration(Me, False)

                docXML = New Xml.XmlDocument
                requestElement = docXML.CreateElement("Objects")
                ' Defect 1T-053210 - Adding the DomainUID attribute of the Query Ref object to the GetObjectsByOBID Query.
                requestElement.SetAttribute("OBID", oStruct.IObject.OBID)
                requestElement.SetAttribute("DomainUID", oStruct.IObject.DomainUID)

                For Each objKeyValuePair As PageQueryItem In pobjQueryResult.QueryItemsByConfig
                    If objKeyValuePair.QueryConfig = objConfig.ConfigurationDisplay Then
                        blnQueryHasItems = True
                        Dim containerElement As Xml.XmlElement = docXML.CreateElement("Object")
                        containerElement.SetAttribute("OBID", objKeyValuePair.OBID)
                        containerElement.SetAttribute("DomainUID", objKeyValuePair.DomainUID)
                        requestElement.AppendChild(containerElement)
                    End If
                Next

                ' An Objects element is added even when it lists no items. The server is called
                ' only if at least one item matched.
                request.AddQueryElement(requestElement)
            Next

            'Defect 1T-0550EF
            'To add the ColumnSetUID as a criteria in the query Request
            If Not String.IsNullOrEmpty(pstrColumnSetUID) Then
                ' ColumnSetUID is sent only when it is given.
                request.AddQueryElement("ColumnSetUID", pstrColumnSetUID)
            End If

            If blnQueryHasItems Then

                'Call the server
                request.Execute()

                If request.HasExceptions() = False Then

                    'Need to save the relations object OBID's returned.  To clear the existance of the relationship
                    Dim objObjectIDs As List(Of String) = request.ClearRelsForObjs()
                    ' Relationships of the returned objects are cleared before instantiation.
                    ' OnRefreshObjects runs in Finally, so those objects are marked again even if
                    ' instantiation throws.
                    Try
                        'Add each StructureObject from the Reply/Container node to the MultiConfigQueryResult.Structures Collection
                        For Each nodContainer As Xml.XmlNode In request.Response.SelectNodes("/Reply/Container")
                            Dim objNewStructCol As StructuredObjectCollection = Me.InstantiateContainer(nodContainer).GetStructure()
                            ' New structures are appended after the existing ones in
                            ' pobjQueryResult.Structures. The request loop has already finished,
                            ' so they are not queried again.
                            pobjQueryResult.Structures.Add(objNewStructCol)
                        Next
                    Finally
                        'Marks the objects changed by new relationship changes.
                        request.OnRefreshObjects(objObjectIDs)
                    End Try
                Else
                    Throw request.GetFailureException()
                End If
            End If
        End Sub
        Public Sub ExecuteMultiConfigQueryByOBIDsLookdown(ByRef pobjQueryResult As TerminatedItemsQueryResult) Implements IDTCSPFSession.ExecuteMultiConfigQueryByOBIDsLookdown
            Dim request As ServerRequest
            Dim docXML As Xml.XmlDocument
            Dim requestElement As Xml.XmlElement
            Dim objKeyValuePair As PageQueryItem
            Dim blnQueryHasItems As Boolean
            request = New ServerRequest(Me, "GetObjsByOBIDLookdown")
            blnQueryHasItems = False

            'For use later, set null config base on request used to generate the MultiConfigQueryResult
            Me.SetUpServerReq(request, pobjQueryResult.ServerRequest.Request)

            For i As Integer = 0 To pobjQueryResult.Structures.Count - 1
                docXML = New Xml.XmlDocument
                requestElement = docXML.CreateElement("Objects")

                ' Unlike ExecuteMulticonfigQueryByOBIDs, items are not filtered by configuration.
                ' Every structure gets an Objects element listing all query items, so N structures
                ' send the item list N times.
                For Each objKeyValuePair In pobjQueryResult.QueryItemsByConfig
                    blnQueryHasItems = True
                    Dim containerElement As Xml.XmlElement = docXML.CreateElement("Object")
                    containerElement.SetAttribute("OBID", objKeyValuePair.OBID)
                    containerElement.SetAttribute("DomainUID", objKeyValuePair.DomainUID)
                    requestElement.AppendChild(containerElement)
                Next
                request.AddQueryElement(requestElement)
            Next



            If blnQueryHasItems Then

                'Call the server
                request.Execute()

                If request.HasExceptions() = False Then
                    'Need to save the relations object OBID's returned.  To clear the existance of the relationship
                    Dim objObjectIDs As List(Of String) = request.ClearRelsForObjs()
                    Try

                        For Each nodContainer As Xml.XmlNode In request.Response.SelectNodes("/Reply/Container")
                            ' Objects are instantiated into the result's own container, not the
                            ' master collection.
                            Dim objNewStructCol As StructuredObjectCollection = pobjQueryResult.Container.InstantiateContainer(nodContainer).GetStructure()

                            pobjQueryResult.Structures.Add(objNewStructCol)
                        Next
                    Finally
                        request.OnRefreshObjects(objObjectIDs)
                    End Try
                Else
                    Throw request.GetFailureException()
                End If
            End If
        End Sub

        Private Sub SetUpServerReq(ByVal pobjServerRequest As ServerRequest, ByVal pdomRequest As Xml.XmlDocument)
            Dim blnIsNullConfigQuery As Boolean = False
            'If this is false, there is no difference query
            If Not pdomRequest.SelectSingleNode("/Query/NullConfigQuery") Is Nothing Then
                ' The original request's NullConfigQuery text is converted with CType, so it must
                ' convert to Boolean; an absent element means False. A NullConfigQuery already
                ' present on the target request is left as it is.
                blnIsNullConfigQuery = CType(pdomRequest.SelectSingleNode("/Query/NullConfigQuery").InnerText, Boolean)
            End If

            If pobjServerRequest.Request.SelectSingleNode("/Query/NullConfigQuery") Is Nothing Then
                pobjServerRequest.AddQueryElement("NullConfigQuery", blnIsNullConfigQuery.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Retrieve the objects from multiple configs by name by pages and returns a result object.
        ''' </summary>
        ''' <param name="pstrName"></param>
        ''' <param name="pstrInterfaceName"></param>
        ''' <param name="pstrColumnSetName"></param>
        ''' <param name="pstrMethodUID"></param>
        ''' <param name="pstrQueryPropComparison"></param>
        ''' <param name="pobjConfigBehaviour"></param>
        ''' <param name="pobjGUIItem"></param>
        ''' <param name="pintPageCount"></param>
        ''' <param name="pblnDisplayInOneWindow"></param>
        ''' <param name="pblnHonourQueryLimit">For expand relationship queries (RHMExpandRelation()) this is False.</param>
        ''' <returns></returns>
        Public Function PageQueryMultiConfigGetObjectsByName(ByVal pstrName As String, _
                                                             ByVal pstrInterfaceName As String, _
                                                             ByVal pstrColumnSetName As String, _
                                                             ByVal pstrMethodUID As String, _
                                                             ByVal pstrQueryPropComparison As String, _
                                                             ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, _
                                                             ByVal pobjGUIItem As ISPFGUIAccessControl, _
                                                             ByVal pintPageCount As Integer, _
                                                             ByVal pblnDisplayInOneWindow As Boolean, _
                                                             ByVal pblnHonourQueryLimit As Boolean) As MultiConfigPageQueryResult Implements IDTCSPFSession.PageQueryMultiConfigGetObjectsByName
            ' This overload defaults pblnDisplayInLightView to False.
            Return Me.PageQueryMultiConfigGetObjectsByName(pstrName, pstrInterfaceName, pstrColumnSetName, pstrMethodUID, pstrQueryPropComparison, pobjConfigBehaviour, _
                                                           pobjGUIItem, pintPageCount, pblnDisplayInOneWindow, pblnHonourQueryLimit, False)
        End Function

        ''' <summary>
        ''' Retrieve the objects from multiple configs by name by pages and returns a result object.
        ''' </summary>
        ''' <param name="pstrName">Name of the object for which the data is required.</param>
        ''' <param name="pstrInterfaceName">Name of the interface for which data is required.</param>
        ''' <param name="pstrColumnSetName">Name of the column set corresponding to the server for which data is required.</param>
        ''' <param name="pstrMethodUID">Server side UID for the method to be executed.</param>
        ''' <param name="pstrQueryPropComparison">Properties to be used in the user query.</param>
        ''' <param name="pobjConfigBehaviour">Indicates the configuration behaviour enum for the query.</param>
        ''' <param name="pobjGUIItem">GUI item containing the access control parameters.</param>
        ''' <param name="pintPageCount">Indicates the number of results to be displayed in each page.</param>
        ''' <param name="pblnDisplayInOneWindow">Indicates the number of results to be displayed in one window.</param>
        ''' <param name="pblnHonourQueryLimit">Determines whether to honour the query limit.</param>
        ''' <param name="pblnDisplayInLightView">Indicates whether the query result should be displayed in light view or dataviewer.</param>
        ''' <returns>First paged result.</returns>
        ''' <remarks></remarks>
        Public Function PageQueryMultiConfigGetObjectsByName(ByVal pstrName As String, _
                                                             ByVal pstrInterfaceName As String, _
                                                             ByVal pstrColumnSetName As String, _
                                                             ByVal pstrMethodUID As String, _
                                                             ByVal pstrQueryPropComparison As String, _
                                                             ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, _
                                                             ByVal pobjGUIItem As ISPFGUIAccessControl, _
                                                             ByVal pintPageCount As Integer, _
                                                             ByVal pblnDisplayInOneWindow As Boolean, _
                                                             ByVal pblnHonourQueryLimit As Boolean, _
                                                             ByVal pblnDisplayInLightView As Boolean) As MultiConfigPageQueryResult Implements IDTCSPFSession.PageQueryMultiConfigGetObjectsByName
            Dim request As QueryRequest
            Dim result As MultiConfigPageQueryResult

            ' RestrictToMaxLimit is always False for this request. The query limit is applied only
            ' through pblnHonourQueryLimit at execution.
            request = New QueryRequest(Me, False, pstrColumnSetName, pstrMethodUID, False, pobjGUIItem, pobjConfigBehaviour)

            request.AddQueryInterface(pstrInterfaceName)

            request.AddQueryProperty("Name", pstrName)

            If Not pstrQueryPropComparison = "" Then
                request.AddQueryPropertyWithCriteria(pstrQueryPropComparison)
            End If

            result = request.PageQueryExecuteMultiConfigQuery(pintPageCount, pblnDisplayInOneWindow, pblnHonourQueryLimit, pblnDisplayInLightView)

            Return result

        End Function
        Public Function PageQueryMultiConfigGetObjectsByNameAndDescription(ByVal pstrName As String, ByVal pstrDescription As String, ByVal pstrInterfaceName As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, ByVal pobjGUIItem As ISPFGUIAccessControl, _
                                                                           ByVal pintPageCount As Integer, _
                                                                           ByVal pblnDisplayInOneWindow As Boolean, _
                                                                           ByVal pblnHonourQueryLimit As Boolean, _
                                                                           ByVal pblnDisplayInLightView As Boolean) As MultiConfigPageQueryResult Implements IDTCSPFSession.PageQueryMultiConfigGetObjectsByNameAndDescription

            Dim request As QueryRequest
            Dim result As MultiConfigPageQueryResult


            request = New QueryRequest(Me, False, pstrColumnSetName, pstrMethodUID, False, pobjGUIItem, pobjConfigBehaviour)
            request.AddQueryInterface(pstrInterfaceName)
            If Not pstrName = "" Then
                request.AddQueryProperty("Name", pstrName)

            End If

            If Not pstrQueryPropComparison = "" Then
                request.AddQueryPropertyWithCriteria(pstrQueryPropComparison)
            End If

            If Not pstrDescription = "" Then
                request.AddQueryProperty("Description", pstrDescription)
            End If

            result = request.PageQueryExecuteMultiConfigQuery(pintPageCount, pblnDisplayInOneWindow, pblnHonourQueryLimit, pblnDisplayInLightView)
            Return result

        End Function
        ''' <summary>
        ''' Gets objects based on the UID. There may be more than one occurrence
        ''' of an object with the criteria between multiple domains.
        ''' </summary>
        ''' <param name="pstrUID"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Preconditions:
        '''   pstrUID &lt;&gt; ""
        ''' </remarks>
        Public Function GetObjectsByUID(ByVal pstrUID As String) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.GetObjectsByUID
            Return GetObjectsByUID(pstrUID, Nothing)
        End Function

        ''' <summary>
        ''' Gets objects based on the UID. There may be more than one occurrence
        ''' of an object with the criteria between multiple domains.
        ''' </summary>
        ''' <param name="pstrUID"></param>
        ''' <param name="pobjContainer"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Preconditions:
        '''   pstrUID &lt;&gt; ""
        ''' </remarks>
        Public Function GetObjectsByUID(ByVal pstrUID As String, ByVal pobjContainer As ContainerObjectDictionary) As SPF.Client.Schema.Collection.IObjectDictionary Implements IDTCSPFSession.GetObjectsByUID
            Dim robjObjects As SPF.Client.Schema.Collection.IObjectDictionary
            Dim objRequest As ServerRequest

            objRequest = New ServerRequest(Me, "GetObjsByUID")
            objRequest.AddQueryElement("Criteria", pstrUID)
            objRequest.Execute()

            robjObjects = Nothing

            ' Returns Nothing when the server reports an exception. One UID may match several
            ' objects across domains.
            If objRequest.HasExceptions() = False Then

                If pobjContainer Is Nothing Then
                    robjObjects = Me.InstantiateContainer(objRequest.Response.SelectSingleNode("/Reply/Container"))
                Else
                    robjObjects = Me.InstantiateObjectsInToContainer(pobjContainer, objRequest.Response.SelectSingleNode("/Reply/Container").ChildNodes)
                End If

            End If

            Return robjObjects
        End Function

        '''******************************************************************************
        ''' <summary>
        ''' Gets an object based on its UID and the domain on which it resides.
        ''' </summary>
        ''' <param name="pstrUID"></param>
        ''' <param name="pstrDomain"></param>
        ''' <returns></returns>
        '''******************************************************************************
        Public Function GetObjectByUIDAndDomain(ByVal pstrUID As String, ByVal pstrDomain As String) As IObject Implements IDTCSPFSession.GetObjectByUIDAndDomain
            Return GetObjectByUIDAndDomain(pstrUID, pstrDomain, Nothing)
        End Function


        Public Function GetObjectByUIDAndDomain(ByVal pstrUID As String, ByVal pstrDomain As String, ByVal pobjContainer As ContainerObjectDictionary) As IObject Implements IDTCSPFSession.GetObjectByUIDAndDomain
            Dim robjObject As Schema.Interface.IObject

            Dim objRequest As ServerRequest = New ServerRequest(Me, "GetObjByUIDAndDomain")
            Dim robjObjects As SPF.Client.Schema.Collection.IObjectDictionary = Nothing
            objRequest.AddQueryElement("Criteria", pstrUID)
            objRequest.AddQueryElement("Domain", pstrDomain)
            objRequest.Execute()

            If objRequest.HasExceptions() = False Then
                If pobjContainer Is Nothing Then
                    robjObjects = InstantiateContainer(objRequest.Response.SelectSingleNode("/Reply/Container"))
                Else
                    robjObjects = Me.InstantiateObjectsInToContainer(pobjContainer, objRequest.Response.SelectSingleNode("/Reply/Container").ChildNodes)
                End If

            End If

            robjObject = Nothing

            ' A single result is returned directly. With several, the one keyed by pstrUID is
            ' chosen. No results or a failed request give Nothing.
            If (robjObjects IsNot Nothing AndAlso robjObjects.Count = 1) Then
                robjObject = robjObjects(0)
            Else
                If (robjObjects IsNot Nothing AndAlso robjObjects.Count > 1) Then
                    robjObject = robjObjects(pstrUID)
                End If

            End If

            Return robjObject
        End Function

#End Region

        ''' <summary>
        ''' Gets related objects or relationships of two objects expanded to a given
        ''' relationship definition.
        ''' </summary>
        ''' <param name="pobjSourceObject"></param>
        ''' <param name="pstrPathDefn"></param>
        ''' <param name="pobjContainer"></param>
        ''' <returns></returns>
        Friend Function ExpandRelation(ByVal pobjSourceObject As Schema.Interface.IObject, ByVal pstrPathDefn As String, ByVal pobjContainer As IObjectDictionary) As SPF.Client.Schema.Collection.IObjectDictionary
            Return ExpandRelation(pobjSourceObject, pstrPathDefn, "", pobjContainer)
        End Function

        ''' <summary>
        ''' Gets related objects or relationships of two objects expanded to a given
        ''' relationship definition.
        ''' </summary>
        ''' <param name="pobjSourceObject"></param>
        ''' <param name="pstrPathDefn"></param>
        ''' <param name="pstrColumnSetName"></param>
        ''' <param name="pobjContainer"></param>
        ''' <returns></returns>
        Friend Function ExpandRelation(ByVal pobjSourceObject As Schema.Interface.IObject, ByVal pstrPathDefn As String, ByVal pstrColumnSetName As String, ByVal pobjContainer As IObjectDictionary) As SPF.Client.Schema.Collection.IObjectDictionary
            ' A single source object is wrapped in a new dictionary so that all overloads share
            ' the collection-based request.
            Dim objSourceCollection As New SPF.Client.Schema.Collection.ObjectDictionary(Me)

            objSourceCollection.Add(pobjSourceObject)

            Return ExpandRelation(objSourceCollection, pstrPathDefn, pstrColumnSetName, pobjContainer)
        End Function
        Friend Function ExpandRelation(ByVal pcolSourceObjects As SPF.Client.Schema.Collection.IObjectDictionary, ByVal pstrPathDefn As String, ByVal pstrColumnSetName As String, ByVal pobjContainer As SPF.Client.Schema.Collection.IObjectDictionary) As SPF.Client.Schema.Collection.IObjectDictionary
            Dim robjObjects As SPF.Client.Schema.Collection.IObjectDictionary

            Dim request As ServerRequest
            request = Me.CreateRequest("ExpandRelation")

            request.AddQueryElement(pcolSourceObjects.GetObjectsNode)
            request.AddQueryElement("Relation", pstrPathDefn)

            ' ColumnSetName is sent only when non-empty. pstrColumnSetName must not be Nothing
            ' because of the Length check.
            If pstrColumnSetName.Length > 0 Then
                request.AddQueryElement("ColumnSetName", pstrColumnSetName)
            End If

            request.Execute()

            robjObjects = Nothing

            If pobjContainer Is Nothing Then
                robjObjects = InstantiateContainer(request.Response.SelectSingleNode("/Reply/Container"))
            Else
                robjObjects = InstantiateObjectsInToContainer(pobjContainer, request.Response.SelectSingleNode("/Reply/Container").ChildNodes)
            End If

            Return robjObjects
        End Function


        Public Function MultiConfigExpandRelation(ByVal pobjObject As Schema.Interface.IObject, ByVal pstrRelation As String, ByVal pstrColumnSetName As String, ByVal pobjQueryConfig As SPFConfiguration, ByRef rintSortColumnIndex As Integer) As StructuredObjectCollection Implements IDTCSPFSession.MultiConfigExpandRelation
            Return Me.MultiConfigExpandRelation(pobjObject, pstrRelation, pstrColumnSetName, pobjQueryConfig, Nothing, rintSortColumnIndex)
        End Function

        Public Function MultiConfigExpandRelation(ByVal pobjObject As Schema.Interface.IObject, ByVal pstrRelation As String, ByVal pstrColumnSetName As String, ByVal pobjQueryConfig As SPFConfiguration) As StructuredObjectCollection Implements IDTCSPFSession.MultiConfigExpandRelation
            ' Receives the sort index that this overload discards. It starts at 0, as the
            ' sort-column search requires.
            Dim lngDummy As Integer

            Return MultiConfigExpandRelation(pobjObject, pstrRelation, pstrColumnSetName, pobjQueryConfig, Nothing, lngDummy)

        End Function

        Public Function MultiConfigExpandRelation(ByVal pobjObject As Schema.Interface.IObject, ByVal pstrRelation As String, ByVal pstrColumnSetName As String, ByVal pobjQueryConfig As SPFConfiguration, ByVal pobjContainer As IObjectDictionary, ByRef rintSortColumnIndex As Integer) As StructuredObjectCollection Implements IDTCSPFSession.MultiConfigExpandRelation
            Return MultiConfigExpandRelation(pobjObject, pstrRelation, pstrColumnSetName, pobjQueryConfig, pobjContainer, rintSortColumnIndex, False, False)
        End Function

        Public Function MultiConfigExpandRelation(ByVal pobjObject As Schema.Interface.IObject, _
                                                  ByVal pstrRelation As String, _
                                                  ByVal pstrColumnSetName As String, _
                                                  ByVal pobjQueryConfig As SPFConfiguration, _
                                                  ByVal pobjContainer As IObjectDictionary, _
                                                  ByRef rintSortColumnIndex As Integer, _
                                                  ByVal pblnByPassAccessControl As Boolean, _
                                                  ByVal pblnRestrictedQuery As Boolean) As StructuredObjectCollection Implements IDTCSPFSession.MultiConfigExpandRelation
            Dim robjObjects As IObjectDictionary
            Dim objRequest As ServerRequest
            Dim pstrRelationUpdate As String = pstrRelation
            Dim objSortColumnSet As ISPFColumnSet
            Dim objColumns As IObjectDictionary
            Dim strSortColumnItemUID As String 'From config
            Dim objEnumerator As IObjectEnumerator

            ' The server is sent the relation UID without a leading "DYN_", so "DYN_Rel1" becomes
            ' "Rel1". Only that exact, case-sensitive prefix is removed.
            If pstrRelationUpdate.StartsWith("DYN_") Then
                pstrRelationUpdate = pstrRelationUpdate.Substring(4)
            End If

            Me.ConfigurationQuery = pobjQueryConfig
            objRequest = Me.CreateRequest("MultiConfigExpandRelation")
            objRequest.AddQueryElement(pobjObject.GetObjectNode)
            objRequest.AddQueryElement("Relation", pstrRelationUpdate)
            If Not pstrColumnSetName = "" Then
                objRequest.AddQueryElement("ColumnSetName", pstrColumnSetName)
            End If
            ' ByPassAccessControl is always sent, as the text "True" or "False".
            objRequest.AddQueryElement("ByPassAccessControl", pblnByPassAccessControl.ToString())
            ' UnRestrictedQuery is sent only for unrestricted expansions; a restricted expansion
            ' simply omits the element.
            If Not pblnRestrictedQuery Then
                objRequest.AddQueryElement("UnRestrictedQuery", "True")
            End If
            objRequest.Execute()


            robjObjects = Nothing
            If pobjContainer Is Nothing Then
                robjObjects = Me.InstantiateContainer(objRequest.Response.SelectSingleNode("/Reply/Container"))
            Else
                robjObjects = Me.InstantiateObjectsInToContainer(pobjContainer, objRequest.Response.SelectSingleNode("/Reply/Container").ChildNodes)
            End If

            ' rintSortColumnIndex is ByRef and is incremented from the caller's value, so callers
            ' must pass 0. Example: with columns A, B, C and SortColumnItemUID B the result is 1.
            ' With no match the loop runs to the end, giving 3, which equals the column count and
            ' is turned into -1.
            If objRequest.Response.SelectSingleNode("/Reply/SortColumnItemUID") IsNot Nothing Then
                strSortColumnItemUID = objRequest.Response.SelectSingleNode("/Reply/SortColumnItemUID").InnerText
                objSortColumnSet = Me.ColumnHeaderCollectionGroup.Item(robjObjects.GetStructure.ColumnSetUID)
                objColumns = objSortColumnSet.GetColumnItems()

                For Each objEnumerator In objColumns
                    If objEnumerator.Value.UID = strSortColumnItemUID Then
                        Exit For
                    End If

                    rintSortColumnIndex += 1
                Next

                If rintSortColumnIndex = objColumns.Count Then
                    rintSortColumnIndex = -1
                End If
            Else
                rintSortColumnIndex = -1
            End If

            Return robjObjects.GetStructure


        End Function
        Public Function RHMExpandRelation(ByVal pobjObject As Schema.Interface.IObject, ByVal pstrRelation As String, ByVal pobjEdgeDef As IEdgeDef, ByVal pstrColumnSetName As String, ByVal pobjQueryConfig As SPFConfiguration, ByRef rintSortColumnIndex As Integer, ByVal pblnSuppressWarnings As Boolean) As StructuredObjectCollection Implements IDTCSPFSession.RHMExpandRelation
            Dim robjObjects As IObjectDictionary
            Dim objRequest As ServerRequest
            Dim pstrRelationUpdate As String = pstrRelation
            Dim objSortColumnSet As ISPFColumnSet
            Dim objColumns As IObjectDictionary
            Dim strSortColumnItemUID As String 'From config
            Dim objEnumerator As IObjectEnumerator
            Dim lngCount As Long
            Dim nodCount As Xml.XmlNode
            Dim blnExpandRel As Boolean

            ' "DYN_" is removed exactly as in MultiConfigExpandRelation, and the shortened UID is
            ' used for both the count request and the expansion request.
            If pstrRelationUpdate.StartsWith("DYN_") Then
                pstrRelationUpdate = pstrRelationUpdate.Substring(4)
            End If

            ' GetNode serializes the query configuration, so it is set here before any request is
            ' built or executed. Passing Nothing installs an empty query configuration through the
            ' setter.
            Me.ConfigurationQuery = pobjQueryConfig
            blnExpandRel = False
            objRequest = Nothing

            ' With pblnSuppressWarnings True the count request and both prompts are skipped, and
            ' the full RHMExpandRelation request always runs.
            If pblnSuppressWarnings = False Then

                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                objRequest = Me.CreateRequest("RHMExpandRelationCount")
                objRequest.AddQueryElement(pobjObject.GetObjectNode)
                objRequest.AddQueryElement("Relation", pstrRelationUpdate)

                If Not pstrColumnSetName = "" Then
                    objRequest.AddQueryElement("ColumnSetName", pstrColumnSetName)
                End If

                objRequest.Execute()
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

                'Grab the count off the request and test with SPFOption (SPFWarningDialogCount)
                'If exceeds Option, give the user a warning msg.
                nodCount = objRequest.Response.SelectSingleNode("/Reply/Count")

                lngCount = CLng(nodCount.InnerText)

                ' The thresholds come from the user's options. With SPFWarningDialogCount 100 and
                ' SPFMaximumSQLLimit 200, a count of 80 shows no prompt, a count of 150 shows the
                ' first prompt quoting 150, and a count of 250 shows the second prompt quoting the
                ' limit 200. Cancel in either prompt returns Nothing to the caller before any
                ' expansion request is made.
                If lngCount > Me.User.SPFWarningDialogCount Then
                    blnExpandRel = True

                    If lngCount <= Me.User.SPFMaximumSQLLimit Then
                        If SPF.Client.Forms.MessageDialog.Show(16525, True, System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Exclamation, System.Windows.Forms.MessageBoxDefaultButton.Button2, _
                                      pobjEdgeDef.IObject.GUIDisplayAs, lngCount.ToString) = System.Windows.Forms.DialogResult.Cancel Then

                            Return Nothing
                        End If
                    Else

                        If SPF.Client.Forms.MessageDialog.Show(16526, True, System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Exclamation, System.Windows.Forms.MessageBoxDefaultButton.Button2, _
                                      pobjEdgeDef.IObject.GUIDisplayAs, Me.User.SPFMaximumSQLLimit.ToString) = System.Windows.Forms.DialogResult.Cancel Then

                            Return Nothing
                        End If
                    End If

                End If
            Else
                blnExpandRel = True
            End If

            ' When warnings are on and the count is at or below SPFWarningDialogCount,
            ' blnExpandRel stays False and no second request is sent. The objects below are then
            ' read from the RHMExpandRelationCount reply, so for small results that reply is
            ' expected to carry the Container and any SortColumnItemUID itself.
            If blnExpandRel = True Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                objRequest = Me.CreateRequest("RHMExpandRelation")
                objRequest.AddQueryElement(pobjObject.GetObjectNode)
                objRequest.AddQueryElement("Relation", pstrRelationUpdate)

                If Not pstrColumnSetName = "" Then
                    objRequest.AddQueryElement("ColumnSetName", pstrColumnSetName)
                End If

                objRequest.Execute()
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            End If

            robjObjects = Nothing

            robjObjects = Me.InstantiateContainer(objRequest.Response.SelectSingleNode("/Reply/Container"))

            ' The sort column is located the same way as in MultiConfigExpandRelation: the columns
            ' before the match are counted onto the caller's value, which must start at 0. No
            ' match yields -1, and so does a reply without SortColumnItemUID.
            If objRequest.Response.SelectSingleNode("/Reply/SortColumnItemUID") IsNot Nothing Then
                strSortColumnItemUID = objRequest.Response.SelectSingleNode("/Reply/SortColumnItemUID").InnerText
                objSortColumnSet = Me.ColumnHeaderCollectionGroup.Item(robjObjects.GetStructure.ColumnSetUID)
                objColumns = objSortColumnSet.GetColumnItems()

                For Each objEnumerator In objColumns
                    If objEnumerator.Value.UID = strSortColumnItemUID Then
                        Exit For
                    End If

                    rintSortColumnIndex += 1
                Next

                If rintSortColumnIndex = objColumns.Count Then
                    rintSortColumnIndex = -1
                End If
            Else
                rintSortColumnIndex = -1
            End If

            If robjObjects IsNot Nothing Then
                Return robjObjects.GetStructure
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Gets all UIDs for which the object has relationships. A server query is made only
        ''' if LookAhead is set to True. Stores the object UIDs in the relationship
        ''' collection in either case.
        ''' </summary>
        ''' <remarks></remarks>
        Public Function RHMExpandAllRelations(ByVal pobjObject As Schema.Interface.IObject, ByVal pobjQueryConfig As SPFConfiguration) As ExpandAllRelsResults Implements IDTCSPFSession.RHMExpandAllRelations
            Dim objOBIDsWithRels As Dictionary(Of String, List(Of EdgeDefForRole))
            Dim objRels As EdgeDefForRole
            Dim pstrEdgeID As String
            Dim objElement As Xml.XmlElement
            Dim objRequest As ServerRequest
            Dim objListRels As List(Of EdgeDefForRole)
            Dim objRelsForObj As List(Of EdgeDefForRole)
            Dim objResults As ExpandAllRelsResults
            Dim blnExpandRel As Boolean
            Dim lngCount As Long
            Dim objNodObject As Xml.XmlNode
            Dim objNodRelations As Xml.XmlNode
            Dim objNodRel As Xml.XmlElement
            Dim strRelUID As String
            Dim objRel As EdgeDefForRole

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            objOBIDsWithRels = New Dictionary(Of String, List(Of EdgeDefForRole))

            objResults = New ExpandAllRelsResults
            'Get all relation UIDs and store them locally
            For Each objRels In pobjObject.GetRelations(True, pobjQueryConfig)
                ' With LookAhead off, every relation returned by GetRelations is expanded. With it
                ' on, only relations whose RelCount is above zero are expanded.
                If Not Me.LookAhead OrElse objRels.RelCount > 0 Then
                    'Could go all the way back to having the location as the key, had to change because
                    'the SearchDirection between different EdgeDefs diverged

                    If objRels.EdgeDef.IObject.UID.StartsWith("DYN_") Then
                        pstrEdgeID = objRels.EdgeDef.IObject.UID.Substring(4)
                    Else
                        pstrEdgeID = objRels.EdgeDef.IObject.UID
                    End If

                    ' Only the first EdgeDefForRole per edge UID is kept, using the UID without
                    ' any "DYN_" prefix, so "DYN_X" and "X" share one entry.
                    If Not objResults.RelsByEdgeID.ContainsKey(pstrEdgeID) Then
                        objResults.RelsByEdgeID.Add(pstrEdgeID, objRels)
                    End If

                    ' Relations are grouped by their parent object's OBID, so each parent appears
                    ' once in the count query with all of its relations listed under it.
                    If objOBIDsWithRels.ContainsKey(objRels.ParentObject.OBID) Then
                        objRelsForObj = objOBIDsWithRels(objRels.ParentObject.OBID)
                    Else
                        objRelsForObj = New List(Of EdgeDefForRole)
                        objOBIDsWithRels.Add(objRels.ParentObject.OBID, objRelsForObj)
                    End If
                    objRelsForObj.Add(objRels)
                End If
            Next

            'When lookahead is on the objOBIDsWithRels will have rels.
            If objOBIDsWithRels.Count > 0 Then

                'OK, lets figure out whether we can bypass a intensive retrieval of the 
                'number of the objects the user is going to see on the screen.
                '1) If the count is below the estimated # of objects
                'that make up the retrieval, fine do the deal like normal
                'If the count is over the Estimated # of Objects SPFOption, do we give a user a warning message?
                'If they cancel, then bail out of this routine the way it was.
                'If they don't cancel ahead do what you normally do.

                objRequest = Me.CreateRequest("RHMExpandRelationCount")
                objElement = objRequest.Request.CreateElement("Query")

                For Each objListRels In objOBIDsWithRels.Values
                    blnExpandRel = True
                    objNodObject = Nothing
                    objNodRelations = Nothing
                    For Each objRel In objListRels
                        ' The first relation of each group creates the parent's object node and
                        ' its Relations element; later relations in the same group append Rel
                        ' children to that node. Example: parent P with edges A and DYN_B yields
                        ' one P node holding Rel A and Rel B.
                        If blnExpandRel = True Then
                            blnExpandRel = False
                            objNodObject = objRel.ParentObject.GetObjectNode()
                            objNodRelations = objNodObject.AppendChild(objNodObject.OwnerDocument.CreateElement("Relations"))
                        End If
                        objNodRel = objNodObject.OwnerDocument.CreateElement("Rel")
                        strRelUID = objRel.EdgeDef.IObject.UID
                        If strRelUID.StartsWith("DYN_") Then
                            strRelUID = strRelUID.Substring(4)
                        End If
                        objNodRel.InnerText = strRelUID
                        objNodRelations.AppendChild(objNodRel)
                    Next
                    objElement.AppendChild(objElement.OwnerDocument.ImportNode(objNodObject, True))
                Next

                objRequest.AddQueryElement(objElement)

                objRequest.Execute()
                ' The count is parsed with CLng from /Reply/Count. A reply without that node, or
                ' with non-numeric text, raises an exception here.
                lngCount = CLng(objRequest.Response.SelectSingleNode("/Reply/Count").InnerText)

                blnExpandRel = False

                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

                If lngCount > Me.User.SPFWarningDialogCount Then
                    blnExpandRel = True
                    If lngCount <= Me.User.SPFMaximumSQLLimit Then
                        If SPF.Client.Forms.MessageDialog.Show(16525, True, System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Exclamation, System.Windows.Forms.MessageBoxDefaultButton.Button2, _
                                      SPF.Client.Resources.SPFResources.GetString(7273), lngCount.ToString) = System.Windows.Forms.DialogResult.Cancel Then

                            Return Nothing
                        End If
                    Else

                        If SPF.Client.Forms.MessageDialog.Show(16526, True, System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Exclamation, System.Windows.Forms.MessageBoxDefaultButton.Button2, _
                                      SPF.Client.Resources.SPFResources.GetString(7273), Me.User.SPFMaximumSQLLimit.ToString) = System.Windows.Forms.DialogResult.Cancel Then

                            Return Nothing
                        End If
                    End If
                End If

                ' As in RHMExpandRelation, when the count stays within SPFWarningDialogCount no
                ' expansion request is sent. Results is then built from the count reply still held
                ' in objRequest.
                If blnExpandRel = True Then
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                    ' If the count reply echoes a Query element, that element replaces the one
                    ' built above for the expansion call. Otherwise the query sent for the count
                    ' is sent again unchanged.
                    If objRequest.Response.SelectSingleNode("/Reply/Query") IsNot Nothing Then
                        objElement = CType(objRequest.Response.SelectSingleNode("/Reply/Query"), Xml.XmlElement)

                    End If
                    'Call RHMExpandRelation on all relationships.

                    objRequest = New ServerRequest(Me, "RHMExpandRelation")
                    objRequest.AddQueryElement(objElement)
                    objRequest.Execute()
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                End If
                objResults.Results = InstantiateContainer(objRequest.Response.SelectSingleNode("/Reply/Container")).GetStructure
            End If
            ' Results stays Nothing when no relation qualified, because no server call was made.
            ' RelsByEdgeID is filled either way.
            Return objResults

        End Function

        Public Function GetAllGraphicObjects(ByVal pobjContainer As List(Of Xml.Linq.XElement)) As ObjectDictionary
            Dim objNewContainer As ObjectDictionary = New ObjectDictionary(Me)

            For Each objObjectinstance As Xml.Linq.XElement In pobjContainer
                Dim objParentInstance As Xml.Linq.XElement = objObjectinstance.Parent

                ' Each element is the IObject part of a graphic item, and its parent's name gives
                ' the class definition. The Name, OBID and UID attributes must be present. Objects
                ' are built fresh and are not added to the master collection.
                Dim objIObject As IObject = New SPF.Client.Schema.Model.ClassDefault(Me, objParentInstance.Name.ToString).IObject
                objIObject.Interfaces("IObject").Properties("Name").SetValue(objObjectinstance.Attribute("Name").Value)
                objIObject.Interfaces("IObject").Properties("OBID").SetValue(objObjectinstance.Attribute("OBID").Value)
                objIObject.Interfaces("IObject").Properties("UID").SetValue(objObjectinstance.Attribute("UID").Value)
                Dim objAttr As Xml.Linq.XAttribute = objObjectinstance.Attribute("DynIconName")

                ' DynIconName is set only when non-blank.
                If objAttr IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objAttr.Value) Then
                    objIObject.Interfaces("IObject").Properties("DynIconName").SetValue(objAttr.Value)
                End If
                ' Only the first I3DRange under the parent is used. Each of its attributes is
                ' copied to the I3DRange property of the same name.
                Dim objI3DRangeEnum As IEnumerable(Of Xml.Linq.XElement) = objParentInstance.Descendants("I3DRange")
                For Each objI3DRange As Xml.Linq.XElement In objI3DRangeEnum
                    If objI3DRange.HasAttributes Then
                        For Each objI3DRangeProp As Xml.Linq.XAttribute In objI3DRange.Attributes
                            objIObject.Interfaces("I3DRange").Properties(objI3DRangeProp.Name.ToString()).SetValue(objI3DRangeProp.Value)
                        Next
                    End If
                    Exit For
                Next
                ' Defect 1T-11971A: Objects without 3D coordinates are appearing in graphic view.
                ' Adding all the TEF specific interfaces for all the objects.
                Dim objTEFPubEnum As IEnumerable(Of Xml.Linq.XElement) = objParentInstance.Descendants("ISPFTEFPublishedItem")
                ' If any ISPFTEFPublishedItem or ISPFTEFPublishedObjectCollection element exists
                ' under the parent, that interface is requested once with the flag True. The
                ' element's content is not read.
                For Each objTEFPub As Xml.Linq.XElement In objTEFPubEnum
                    Dim objPSet As IInterface = objIObject.Interfaces("ISPFTEFPublishedItem", True)
                    Exit For
                Next
                Dim objTEFPubObjEnum As IEnumerable(Of Xml.Linq.XElement) = objParentInstance.Descendants("ISPFTEFPublishedObjectCollection")
                For Each objTEFPubObj As Xml.Linq.XElement In objTEFPubObjEnum
                    Dim objPSet As IInterface = objIObject.Interfaces("ISPFTEFPublishedObjectCollection", True)
                    Exit For
                Next
                objNewContainer.Add(objIObject)
            Next
            Return objNewContainer
        End Function

        Public Function InstantiateContainer(ByVal pnodContainer As Xml.XmlNode) As ObjectDictionary Implements IDTCSPFSession.InstantiateContainer
            ' A missing container node gives Nothing, so callers that chain GetStructure need the
            ' reply to contain one.
            If pnodContainer Is Nothing Then
                Return Nothing
            End If

            Return InstantiateObjects(pnodContainer.ChildNodes)

        End Function


        '''******************************************************************************
        ''' <summary>
        ''' Takes existing objects on the server and converts them to SPF .NET objects but can't be an
        ''' addition if the object doesn't exist on the server.  This function can't be a
        ''' way to add objects.
        ''' </summary>
        ''' <param name="pnodObjects"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' The objects exist, though the properties may not.
        ''' Checks the master collection to see if the object was previously
        ''' returned.
        ''' </remarks>
        '''******************************************************************************
        Public Function InstantiateObjects(ByVal pnodObjects As Xml.XmlNodeList) As ObjectDictionary Implements IDTCSPFSession.InstantiateObjects
            ' Scoped-by data for interfaces new to the session is fetched in one call before any
            ' object is built.
            OnEnsureWeHaveScopedByForItems(pnodObjects)

            Dim robjObjects As ObjectDictionary
            Dim nodObject As Xml.XmlElement
            Dim objRelationships As ArrayList
            Dim objStructuredObject As StructuredObjectCollection

            Dim nodRel As Xml.XmlElement

            robjObjects = New ObjectDictionary(Me)
            For Each nodObject In pnodObjects
                ' Pass one builds plain objects. Rel and Structure elements are skipped here and
                ' handled in later passes.
                Select Case nodObject.Name.ToUpper
                    Case "REL"
                    Case "STRUCTURE"
                    Case Else
                        'Structures are handled after all objects are done, because the objects must exist on the client
                        'to be part of a structure.
                        robjObjects.Add(InstantiateObject(nodObject))
                End Select
            Next

            'Instantiate all relationships by adding the primitives objects first and then
            'the relationship objects
            objRelationships = New ArrayList()

            For Each nodRel In pnodObjects
                Select Case nodRel.Name.ToUpper
                    Case "REL"
                        ' OBID1 and OBID2 are filled from UID1 and UID2 when empty, before the end
                        ' check below reads them.
                        Me.PreProcessElement(nodRel)
                        ' A relationship whose two ends are already in the master collection is
                        ' built in this pass. The rest are deferred and built afterwards in
                        ' document order.
                        If Me.MasterCollection.Contains(nodRel.SelectSingleNode("IRel/@OBID1").Value) And Me.MasterCollection.Contains(nodRel.SelectSingleNode("IRel/@OBID2").Value) Then
                            robjObjects.Add(InstantiateObject(nodRel))
                        Else
                            objRelationships.Add(nodRel)
                        End If
                    Case "STRUCTURE"
                End Select
            Next

            For Each nodRel In objRelationships
                robjObjects.Add(InstantiateObject(nodRel))
            Next

            'Structures are handled after all objects are done, because the objects must exist on the client
            'to be part of a structure.
            For Each nodObject In pnodObjects
                ' Structures come last because they refer by OBID to objects that must already be
                ' instantiated.
                Select Case nodObject.Name.ToUpper
                    Case "STRUCTURE"
                        objStructuredObject = New StructuredObjectCollection(robjObjects, nodObject.GetAttribute("ColumnSetUID"))
                        OnInstantiateStructure(objStructuredObject, nodObject.SelectNodes("obj"), robjObjects)
                End Select
            Next

            Return robjObjects

        End Function

        Public Function InstantiateObject(ByVal pnodObject As Xml.XmlElement) As Schema.Interface.IObject Implements IDTCSPFSession.InstantiateObject
            OnEnsureWeHaveScopedByForItem(pnodObject)
            Dim robjObject As Schema.Interface.IObject = Nothing
            Dim strOBID As String

            strOBID = pnodObject.SelectSingleNode("IObject/@OBID").Value
            ' An OBID already in the master collection reuses that instance and refreshes it with
            ' no configuration. A new OBID is refreshed with the create configuration and then
            ' registered, so each OBID maps to one client object.
            robjObject = Me.MasterCollection(strOBID)

            If robjObject Is Nothing Then
                robjObject = New SPF.Client.Schema.Model.ClassDefault(Me, pnodObject.Name).IObject
                robjObject.Refresh(pnodObject, Me.ConfigurationCreate)

                Me.MasterCollection.Add(robjObject)
            Else
                robjObject.Refresh(pnodObject, Nothing)

            End If

            Return robjObject
        End Function


        '''******************************************************************************
        ''' <summary>
        ''' Instantiates one object from XML, for an XML file.
        ''' </summary>
        ''' <param name="pnodObject">XML Element containing the data defining the object</param>
        ''' <param name="pblnFromXMLFile">If true, will update the data of the object in SPF.</param>
        ''' <returns>SharedObject</returns>
        ''' <remarks></remarks>
        '''******************************************************************************
        Public Function InstantiateObject(ByVal pnodObject As Xml.XmlElement, ByVal pblnFromXMLFile As Boolean) As Schema.Interface.IObject Implements IDTCSPFSession.InstantiateObject
            OnEnsureWeHaveScopedByForItem(pnodObject)
            Dim robjObject As SPF.Client.Schema.Interface.IObject = Nothing
            ' With pblnFromXMLFile True, the master-collection lookup is skipped and a new object
            ' is always created and added, even when that OBID is already present.
            If pblnFromXMLFile = False Then
                robjObject = InstantiateObject(pnodObject)
            Else
                robjObject = New SPF.Client.Schema.Model.ClassDefault(Me, pnodObject.Name).IObject
                robjObject.Refresh(pnodObject, Me.ConfigurationCreate)
                Me.MasterCollection.Add(robjObject)
            End If

            Return robjObject
        End Function
        '''******************************************************************************
        ''' <summary>
        ''' Adds the objects to a structure, including its children.
        ''' </summary>
        ''' <param name="pobjStructure">The actual structure that is returned based on what the Display request is making</param>
        ''' <param name="pnodStructure"></param>
        ''' <param name="pobjObjects"></param>
        ''' <remarks></remarks>
        '''******************************************************************************
        Private Sub OnInstantiateStructure(ByVal pobjStructure As StructuredObjectCollection, ByVal pnodStructure As Xml.XmlNodeList, ByVal pobjObjects As ObjectDictionary)
            Dim objChildObjects As Xml.XmlElement
            Dim strObjID As String
            Dim strImpliedUniqueObjID As String
            Dim objchildobject As Schema.Interface.IObject
            Dim objStructObject As StructuredObject
            Dim objAttributes As System.Collections.Hashtable

            objAttributes = New System.Collections.Hashtable()
            For Each objChildObjects In pnodStructure
                strObjID = objChildObjects.GetAttribute("obid")
                ' The same OBID can appear several times in one structure level. When the element
                ' has a second attribute in document order, its value is appended to form the key:
                ' obid "A1" with a second attribute value "2" gives "A12". Keys are unique only
                ' within one call, that is, within one level.
                strImpliedUniqueObjID = strObjID

                'In a structure, the same object can be multiply instantiated, for instance,
                'in a direct pathes - the owning side is also the expanded-to side.
                If objChildObjects.Attributes.Count > 1 Then
                    strImpliedUniqueObjID = strImpliedUniqueObjID & objChildObjects.Attributes.Item(1).Value
                End If
                If objAttributes.ContainsKey(strImpliedUniqueObjID) = False Then
                    objAttributes.Add(strImpliedUniqueObjID, strObjID)
                    'code for scenario when the pobjObject is nothing the first time.
                    objchildobject = MasterCollection.Item(strObjID)

                    ' An object not yet in the master collection is looked up among this batch's
                    ' objects. If it is in neither place, SPFException 6953 is thrown with the
                    ' OBID.
                    If objchildobject Is Nothing Then
                        If Not pobjObjects Is Nothing AndAlso pobjObjects.Count > 0 Then
                            Dim objEnumerator As IObjectEnumerator = pobjObjects.GetEnumerator
                            While objEnumerator.MoveNext
                                If objEnumerator.Value.OBID = strObjID Then
                                    objchildobject = objEnumerator.Value
                                    Exit While
                                End If
                            End While
                        End If
                        If objchildobject Is Nothing Then
                            Throw New SPFException(6953, New String() {strObjID})
                        End If
                    End If
                    objStructObject = pobjStructure.Add(objchildobject)

                    For Each objElementAttribute As Xml.XmlAttribute In objChildObjects.Attributes
                        ' Every attribute except obid, compared without case, becomes a structure
                        ' property of the same name.
                        If objElementAttribute.Name.ToUpper() <> "OBID" Then
                            objStructObject.Properties.Add(objElementAttribute.Name, objElementAttribute.Value)
                        End If

                    Next

                    ' Nested obj elements become children and are built recursively by the same
                    ' rules, each level with its own duplicate check.
                    OnInstantiateStructure(CType(objStructObject.Children, StructuredObjectCollection), objChildObjects.SelectNodes("obj"), pobjObjects)
                End If
            Next


        End Sub

        '''******************************************************************************
        ''' <summary>
        ''' Gets the scoped bys of the given interface definitions from the server.
        ''' </summary>
        ''' <param name="pobjClassDefsList"></param>
        '''******************************************************************************
        Protected Friend Sub OnCallServerToCaptureIDefs(ByVal pobjClassDefsList As List(Of String))
            Dim objServerRequest As ServerRequest
            ' An empty list makes no server call, so callers can pass their new-interface list
            ' unconditionally. Server failures are ignored, and because callers have already added
            ' the names to marrIDefList, those interfaces are not requested again this session.
            If pobjClassDefsList.Count > 0 Then
                Dim stpTimeTaken As New System.Timers.StopWatch()

                objServerRequest = New ServerRequest(Me, "GetScopedBysForIDefs")
                For Each strClassID As String In pobjClassDefsList
                    objServerRequest.AddQueryElement("IDef", strClassID)
                Next

                objServerRequest.Execute()
                If Not objServerRequest.HasExceptions Then
                    OnDeSerializeSBys(objServerRequest.Response.SelectNodes("/Reply/IDefs/IDef"))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Gets the shortcut relationships and methods for the current user
        ''' </summary>
        ''' <param name="pobjIDefsList"></param>
        ''' <remarks></remarks>
        Public Sub GetShortCutsForIDefs(ByVal pobjIDefsList As List(Of String))

            ' No call is made when the list is empty or shortcuts are disabled for the session.
            If pobjIDefsList.Count > 0 AndAlso Me.ShortcutsEnabled Then
                Dim stpTimeTaken As New System.Timers.StopWatch()
                Dim objServerRequest As ServerRequest = New ServerRequest(Me, "GetShortCutsForIDefs")
                For Each strIDef As String In pobjIDefsList
                    objServerRequest.AddQueryElement("IDef", strIDef)
                Next

                objServerRequest.Execute()
                If Not objServerRequest.HasExceptions Then
                    OnDeSerializeShortCuts(objServerRequest.Response.SelectNodes("/Reply/IDefs/IDef"))
                End If
            End If

        End Sub

        ''' <summary>
        ''' Load a set of Shortcuts for an interface
        ''' </summary>
        ''' <param name="pnodList">Shortcuts for an interface</param>
        ''' <remarks></remarks>
        Private Sub OnDeSerializeShortCuts(ByVal pnodList As Xml.XmlNodeList)
            ' Each IDef element is keyed by its UID attribute and carries SCUT children for
            ' methods and RSCUT children for relationships.
            For Each itmElement As Xml.XmlElement In pnodList

                'Call the De serialize of Shortcut Methods
                Dim strIDef As String = itmElement.GetAttribute("UID")

                'Get a list of Methods for an interface and serialize Method Shortcuts 
                Dim objMethodShortcutList As Xml.XmlNodeList = itmElement.SelectNodes("SCUT")
                OnDeSerializeShortcutMethods(strIDef, objMethodShortcutList)

                'Get a list of Relationships for an interface and serialize Relationship Shortcuts 
                Dim objRelationshipShortcutList As Xml.XmlNodeList = itmElement.SelectNodes("RSCUT")
                OnDeserializeRelationShortcuts(strIDef, objRelationshipShortcutList)
            Next
        End Sub

#Region "SCHEMA_DESERIALIZE"

        ''' <summary>
        ''' Ensures that the local interface dictionaries conform to the SPF
        ''' session requirement for which interfaces the user is permitted to access.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Protected Friend Sub OnEnsureWeHaveScopedByForItems(ByVal pnodObjects As Xml.XmlNodeList)

            'The tests should be in the calling procedures, and not
            'here.  The action procedure and its allowing test procedure
            'should be local to each other.  This proc should be called,
            'only if the test returns True.
            If Me.mobjPropertiesScopedBy Is Nothing Then
                ' mobjPropertiesScopedBy is still Nothing while the constructor instantiates the
                ' user and role containers. Those early objects therefore skip this step, make no
                ' scoped-by call, and their interface names are not recorded in marrIDefList.
                Return
            End If

            Dim objNewInterfaces As List(Of String) = New List(Of String)
            For Each element As Xml.XmlElement In pnodObjects
                ' The name of every child element of an object element is taken as an interface
                ' UID. Only the exact, case-sensitive name "Structure" is skipped, whereas the
                ' instantiation passes compare names without case.
                If element.Name <> "Structure" Then
                    For Each [interface] As Xml.XmlNode In element.ChildNodes
                        Dim i As String = [interface].Name
                        ' marrIDefList records every interface already requested. Each interface
                        ' is therefore sent at most once per session, and all interfaces new to
                        ' this batch go to the server in a single call.
                        If Not marrIDefList.Contains(i) Then
                            marrIDefList.Add(i)
                            objNewInterfaces.Add(i)
                        End If
                    Next
                End If
            Next

            'This OnCall section calls the server only once to fetch the ScopedBys for the newly found relationships.
            ' Now finally all the scopedby have been identified, go and call the server
            OnCallServerToCaptureIDefs(objNewInterfaces)

        End Sub

        Protected Friend Sub OnEnsureWeHaveScopedByForItems(ByVal pcolInterfaceList As List(Of String))
            Dim objNewInterfaces As List(Of String) = New List(Of String)

            For Each interfaceDef As String In pcolInterfaceList
                If Not marrIDefList.Contains(interfaceDef) Then
                    marrIDefList.Add(interfaceDef)
                    objNewInterfaces.Add(interfaceDef)
                End If
            Next

            'Defect 1T-05DFC4
            'This OnCall section calls the server only once to fetch the ScopedBys for the newly found relationships.
            ' Now finally all the scopedby have been identified, go and call the server
            OnCallServerToCaptureIDefs(objNewInterfaces)
        End Sub

        ''' <summary>
        ''' Ensures that the local interface dictionaries conform to the SPF
        ''' session requirement for which interfaces the user is permitted to access.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Protected Friend Sub OnEnsureWeHaveScopedByForItem(ByVal pnodObject As Xml.XmlElement)

            'Tests should be done before the call, not in here.  This procedure
            'should be local to the one doing the test.
            If Me.mobjPropertiesScopedBy Is Nothing Then
                Return
            End If

            Dim objNewInterfaces As List(Of String) = New List(Of String)
            ' Same rule as the list overload: every child element name is an interface UID, and an
            ' element named exactly "Structure" contributes none.
            If pnodObject.Name <> "Structure" Then

                For Each [interface] As Xml.XmlNode In pnodObject.ChildNodes
                    Dim i As String = [interface].Name
                    If Not marrIDefList.Contains(i) Then
                        marrIDefList.Add(i)
                        objNewInterfaces.Add(i)
                    End If
                Next
            End If

            'Defect 1T-05DFC4
            'This OnCall section calls the server only once to fetch the ScopedBys for the newly found relationships.
            ' Now finally all the scopedby have been identified, go and call the server
            OnCallServerToCaptureIDefs(objNewInterfaces)

        End Sub


        Private Sub OnAddBasicOnes(ByVal parrTempClassDefList As List(Of String))
            ' Add basic Client Internal Interface pieces of information systems
            ' nothing known since the server has no information about these Interfaces.
            Dim objInternalClientInterfaces As List(Of String) = New List(Of String)
            ' These interfaces go out in the constructor's first scoped-by call. This runs once
            ' while marrIDefList is still empty, so no duplicate check is needed; the earlier
            ' container instantiations add nothing to that list because their guard returns first.
            objInternalClientInterfaces.Add("IObject")
            objInternalClientInterfaces.Add("IRel")
            objInternalClientInterfaces.Add("ISPFMethod")
            objInternalClientInterfaces.Add("ISPFMenuItem")
            objInternalClientInterfaces.Add("ISPFClientAPI")
            objInternalClientInterfaces.Add("ISPFMenu")
            objInternalClientInterfaces.Add("ISPFToolbar")
            objInternalClientInterfaces.Add("ISPFDrillDownItem")
            objInternalClientInterfaces.Add("ISPFHomeCollection")
            'Adding SPFQFindItem Interface to the Top Level Tree Menu
            objInternalClientInterfaces.Add("ISPFQFindItem")
            objInternalClientInterfaces.Add("ISPFUserOptions")
            objInternalClientInterfaces.Add("ISPFFormPurpose")
            objInternalClientInterfaces.Add("ISPFConfigurationTop")
            objInternalClientInterfaces.Add("ISPFDataAccessGroup")
            objInternalClientInterfaces.Add("ISPFDisplayItem")
            objInternalClientInterfaces.Add("ISPFSection")
            objInternalClientInterfaces.Add("ISPFForm")
            objInternalClientInterfaces.Add("ISPFRole")
            objInternalClientInterfaces.Add("ISPFRoleAssignment")
            objInternalClientInterfaces.Add("ISPFConfigurationStatus")
            objInternalClientInterfaces.Add("ISPFLoginUser")

            objInternalClientInterfaces.Add("ISPFColumnItem")
            objInternalClientInterfaces.Add("ISPFColumnSet")
            objInternalClientInterfaces.Add("ISPFColumnSetColumnItem")

            objInternalClientInterfaces.Add("ISPFSubscribableItem")
            objInternalClientInterfaces.Add("ISPFAdminItem")
            objInternalClientInterfaces.Add("ISPFGUIDisplay")
            objInternalClientInterfaces.Add("ISPFGUIAccessControl")
            objInternalClientInterfaces.Add("ISPFConfigurationItem")
            objInternalClientInterfaces.Add("ISPFShortcutMethod")
            objInternalClientInterfaces.Add("ISPFConfigurationOptions")
            objInternalClientInterfaces.Add("ISPFWorkflowOptions")
            objInternalClientInterfaces.Add("ISPFOptions")
            objInternalClientInterfaces.Add("ISPFFileMngmtOptions")
            objInternalClientInterfaces.Add("ISPFIntegrationOptions")

            'SPF Dynamic Rel
            objInternalClientInterfaces.Add("IRelDef2")
            objInternalClientInterfaces.Add("IRelDef")
            objInternalClientInterfaces.Add("ISPFRelDefExt")

            For Each strInterface As String In objInternalClientInterfaces
                parrTempClassDefList.Add(strInterface)
                marrIDefList.Add(strInterface)
            Next
        End Sub

        Friend Sub OnDeSerializeSBys(ByVal pnodList As Xml.XmlNodeList)
            For Each itmElement As Xml.XmlElement In pnodList
                Dim strInterface As String = itmElement.GetAttribute("UID")
                'Add the scoped by IDefs, since we are dealing with them.
                If Not InterfaceDefList.Contains(itmElement.GetAttribute("UID")) Then
                    ' InterfaceDefList is the same list as marrIDefList, so interfaces named by
                    ' the server are also marked as already known.
                    InterfaceDefList.Add(itmElement.GetAttribute("UID"))
                End If
                ' In every dictionary filled here, the first value received for a key is kept and
                ' later replies never overwrite it. Property UIDs are keys across all interfaces,
                ' so a property exposed by two interfaces keeps the first interface's UID in
                ' PropertiesInterfaceUID.
                If Not mobjInterfacesDisplayAs.ContainsKey(itmElement.GetAttribute("UID")) Then
                    mobjInterfacesDisplayAs.Add(itmElement.GetAttribute("UID"), itmElement.GetAttribute("DAs"))
                End If

                For Each TempElement As Xml.XmlElement In itmElement.SelectNodes("SBy")
                    If Not mobjPropertiesScopedBy.ContainsKey(TempElement.GetAttribute("UID")) Then
                        mobjPropertiesScopedBy.Add(TempElement.GetAttribute("UID"), TempElement.GetAttribute("TUID"))
                    End If

                    If Not mobjPropertiesDisplayAs.ContainsKey(TempElement.GetAttribute("UID")) Then
                        mobjPropertiesDisplayAs.Add(TempElement.GetAttribute("UID"), TempElement.GetAttribute("DAs"))
                    End If

                    'Defect 1T-044DD2
                    If Not mobjPropertiesScopedByUID.ContainsKey(TempElement.GetAttribute("UID")) Then
                        mobjPropertiesScopedByUID.Add(TempElement.GetAttribute("UID"), TempElement.GetAttribute("SUID"))
                    End If

                    'Defect 1T-053D44
                    If Not mobjPropertiesInterfaceUID.ContainsKey(TempElement.GetAttribute("UID")) Then
                        mobjPropertiesInterfaceUID.Add(TempElement.GetAttribute("UID"), TempElement.GetAttribute("IUID"))
                    End If

                    'Defect 1T-132920
                    If Not mobjPropertiesIsRequired.ContainsKey(TempElement.GetAttribute("UID")) Then
                        ' REQD must be "True" or "False" in any case. Convert.ToBoolean throws
                        ' FormatException on any other text, including the empty string
                        ' GetAttribute returns for an absent attribute, and that aborts the rest
                        ' of the reply.
                        mobjPropertiesIsRequired.Add(TempElement.GetAttribute("UID"), Convert.ToBoolean(TempElement.GetAttribute("REQD")))
                    End If
                Next

            Next

        End Sub

        ''' <summary>
        ''' Loads a set of Shortcut Methods from an XMLNodeList into this SPFSession object 
        ''' </summary>
        ''' <param name="pstrIDef">Interface definition for which the Methods are being loaded</param>
        ''' <param name="pnodList">List of Shortcut Methods nodes for the input interface</param>
        ''' <remarks></remarks>
        Protected Friend Sub OnDeSerializeShortcutMethods(ByVal pstrIDef As String, ByVal pnodList As Xml.XmlNodeList)


            ' The key is created even when no SCUT nodes came back, so an interface that was asked
            ' about always has an entry, possibly an empty list.
            If Not mobjShortcutMethods.ContainsKey(pstrIDef) Then
                mobjShortcutMethods.Add(pstrIDef, New List(Of ShortcutMethod))
            End If

            If pnodList Is Nothing Then 'If no Shortcut Methods are found, then return
                Return
            End If

            ' Methods are appended, so loading the same interface twice without clearing
            ' duplicates them. A node lacking a required attribute throws and stops the rest.
            For Each itmItemNode As Xml.XmlElement In pnodList

                'Create a ShortCut Method
                Dim objMethodShortcut As ShortcutMethod = New ShortcutMethod(itmItemNode, pstrIDef)
                'Add the Method shortcut to the collection
                mobjShortcutMethods(pstrIDef).Add(objMethodShortcut)
            Next

        End Sub

        Protected Friend Sub OnDeserializeRelationShortcuts(ByVal pstrIDef As String, _
                                                            ByVal pobjNodeList As Xml.XmlNodeList)

            Dim listOfRelationshipShortcuts As IList(Of ISPFShortcut) = Nothing
            ' An existing list for the interface is appended to, not replaced.
            If mobjShortcutRelations.ContainsKey(pstrIDef) Then
                listOfRelationshipShortcuts = mobjShortcutRelations(pstrIDef)
            Else
                listOfRelationshipShortcuts = New List(Of ISPFShortcut)(pobjNodeList.Count)
                mobjShortcutRelations.Add(pstrIDef, listOfRelationshipShortcuts)
            End If

            If Not (pobjNodeList Is Nothing OrElse pobjNodeList.Count <= 0) Then

                For Each element As Xml.XmlElement In pobjNodeList
                    Dim objShortcutRelation As ISPFShortcut = DeserializeRelationShortcut(pstrIDef, element)
                    ' Only shortcuts whose Validate returns True are kept. Attribute errors from
                    ' DeserializeRelationShortcut throw rather than being skipped.
                    If objShortcutRelation.Validate() Then
                        listOfRelationshipShortcuts.Add(objShortcutRelation)
                    End If
                Next

            End If

        End Sub

        ''' <summary>
        ''' Converts XmlElement to a SPFRelShortcut object. Throws System.ArgumentException, in case of bad XML.
        ''' Returns a SPFRelShortcut object
        ''' </summary>
        ''' <param name="pstrIDef">The interface definiton for the shortcut.</param>
        ''' <param name="pobjElement">The Xml element containing the serialized shortcut.</param>
        Private Function DeserializeRelationShortcut(ByVal pstrIDef As String, _
                                                    ByVal pobjElement As Xml.XmlElement) As ISPFShortcut
            Dim retShortcut As ISPFShortcut = Nothing

            If pobjElement Is Nothing OrElse String.IsNullOrEmpty(pstrIDef) Then
                Return retShortcut
            End If

            Dim strCategoryToken As String = pobjElement.GetAttribute("CAT")
            Dim strCascadeGroupToken As String = pobjElement.GetAttribute("CAS")
            Dim strDisplayText As String = Nothing
            Dim strDisplayTextToken As String = pobjElement.GetAttribute("SDT")
            Dim strIconToken As String = pobjElement.GetAttribute("SIC")
            Dim strLinkageToken As String = pobjElement.GetAttribute("LINK")
            Dim strDisplayType As String = pobjElement.GetAttribute("SORT")
            Dim strTooltip As String = pobjElement.GetAttribute("STT")

            ' CAT, SDT, SIC, LINK, SORT and STT are required and are checked in that order. CAS is
            ' optional.
            If String.IsNullOrEmpty(strCategoryToken) Then
                Throw New ArgumentException("Attribute CAT not present")
            ElseIf String.IsNullOrEmpty(strDisplayTextToken) Then
                Throw New ArgumentException("Attribute SDT not present")
            ElseIf String.IsNullOrEmpty(strIconToken) Then
                Throw New ArgumentException("Attribute SIC not present")
            ElseIf String.IsNullOrEmpty(strLinkageToken) Then
                Throw New ArgumentException("Attribute LINK not present")
            ElseIf String.IsNullOrEmpty(strDisplayType) Then
                Throw New ArgumentException("Attribute SORT not present")
            ElseIf String.IsNullOrEmpty(strTooltip) Then
                Throw New ArgumentException("Attribute STT not present")
            End If

            If Not String.IsNullOrEmpty(strCascadeGroupToken) Then
                ' A CAS of "#" followed by an integer names a resource string used as the group
                ' display text, and a non-numeric suffix leaves no text. Any other CAS is used as
                ' the text itself.
                If strCascadeGroupToken.StartsWith("#") Then
                    Dim resId As Integer = 0
                    If Integer.TryParse(strCascadeGroupToken.Substring(1), resId) Then
                        strDisplayText = SPF.Client.Resources.SPFResources.GetString(resId)
                    End If
                Else
                    strDisplayText = strCascadeGroupToken
                End If
            End If

            ' A shortcut with no group text uses a run of Z characters, so it sorts after groups
            ' whose names begin with letters.
            Dim strParentDisplay As String = If(String.IsNullOrEmpty(strDisplayText), _
                                                "ZZZZZZZZZZZZ", _
                                                strDisplayText)

            ' Category "Rel" sorts first with "10", and all other categories get "20". Example:
            ' CAT "Rel", no CAS, SORT "Parts" gives "10:ZZZZZZZZZZZZ:Parts"; CAT "Doc", CAS
            ' "Files", SORT "A" gives "20:Files:A".
            Dim strCategorySortOrder As String = If(strCategoryToken = "Rel", "10", "20")
            Dim strSortValue = $"{strCategorySortOrder}:{strParentDisplay}:{strDisplayType}"

            ' CascadeGroup keeps the raw CAS token, not the resolved text. The tooltip is the
            ' resource text followed by a space and the STT value.
            retShortcut = New SPF.Common.Shortcut.SPFRelShortcut With {
                    .Category = strCategoryToken,
                    .CascadeGroup = strCascadeGroupToken,
                    .DisplayText = strDisplayTextToken,
                    .Icon = strIconToken,
                    .Linkage = strLinkageToken,
                    .SortValue = strSortValue,
                    .Tooltip = $"{SPF.Client.Resources.SPFResources.GetString(8862)} {strTooltip}"}

            Return retShortcut
        End Function


#End Region

        ''' <summary>
        ''' Returns an object dictionary that has not been set up
        ''' as a view, but a `container' whose objects' lifespans are
        ''' not managed.  The dictionary will need to have a view object
        ''' applied to it to control the lifespans of the objects.  The
        ''' view object should be a sort of window to the objects for the
        ''' client.
        ''' </summary>
        ''' <param name="pnodObjects"></param>
        ''' <returns></returns>
        Public Function InstantiateObjectsInToContainer(ByVal pnodObjects As Xml.XmlNodeList) As ContainerObjectDictionary Implements IDTCSPFSession.InstantiateObjectsInToContainer
            ' Builds into a new container, not the master collection.
            Dim robjObjects As New ContainerObjectDictionary(Me)

            Me.InstantiateObjectsInToContainer(robjObjects, pnodObjects)

            Return robjObjects
        End Function

        Public Function InstantiateObjectsInToContainer(ByVal pobjContainer As IObjectDictionary, ByVal pnodObjects As Xml.XmlNodeList) As SPF.Client.Schema.Collection.ObjectDictionary Implements IDTCSPFSession.InstantiateObjectsInToContainer
            OnEnsureWeHaveScopedByForItems(pnodObjects)

            Dim robjObjects As SPF.Client.Schema.Collection.ObjectDictionary
            Dim nodObject As Xml.XmlElement
            Dim objRelationships As ArrayList
            Dim nodRel As Xml.XmlElement
            'Need to retain the module-structure from the .net classes, in case multiple objects are instantiated
            'from the same guid.
            Dim objStructuredObject As StructuredObjectCollection

            robjObjects = New SPF.Client.Schema.Collection.ObjectDictionary(Me)
            For Each nodObject In pnodObjects
                Select Case nodObject.Name.ToUpper
                    Case "REL"
                    Case "STRUCTURE"
                    Case Else
                        'Structures are handled after all objects are done, because the objects must exist on the client
                        'to be part of a structure.
                        PreProcessElement(nodObject)
                        ' Unlike InstantiateObjects, plain objects are preprocessed too, and
                        ' relationship ends are checked by OBID in the target container rather
                        ' than in the master collection.
                        robjObjects.Add(InstantiateObjectIntoContainer(pobjContainer, nodObject))
                End Select
            Next

            'Instantiate all relationships by adding the primitives objects first and then
            'the relationship objects
            objRelationships = New ArrayList()

            For Each nodRel In pnodObjects
                Select Case nodRel.Name.ToUpper
                    Case "REL"
                        PreProcessElement(nodRel)
                        If pobjContainer.ContainsByObid(nodRel.SelectSingleNode("IRel/@OBID1").Value) And pobjContainer.ContainsByObid(nodRel.SelectSingleNode("IRel/@OBID2").Value) Then
                            robjObjects.Add(InstantiateObjectIntoContainer(pobjContainer, nodRel))
                        Else
                            objRelationships.Add(nodRel)
                        End If
                    Case "STRUCTURE"
                End Select
            Next

            For Each nodRel In objRelationships
                'Objects instantiated here are missing some key structural properties.
                robjObjects.Add(InstantiateObjectIntoContainer(pobjContainer, CType(nodRel, Xml.XmlElement)))
            Next

            'Structures are handled after all objects are done, because the objects must exist on the client
            'to be part of a structure.
            For Each nodObject In pnodObjects
                Select Case nodObject.Name.ToUpper
                    Case "STRUCTURE"
                        ' Each Structure element produces its own structure collection, attached
                        ' to the returned dictionary through SetStructure in document order.
                        objStructuredObject = New StructuredObjectCollection(pobjContainer, nodObject.GetAttribute("ColumnSetUID"))
                        OnInstantiateStructureInContainer(pobjContainer, objStructuredObject, nodObject.SelectNodes("obj"))
                        robjObjects.SetStructure(objStructuredObject)
                End Select
            Next

            Return robjObjects
        End Function

        ''' <summary>
        ''' If the TerminationDate is "", sets it to the server default value.  If the OBID1 and 2 are "",
        ''' fix them from the UID1 and UID2 of IRel.
        ''' </summary>
        ''' <param name="pnodObject"></param>
        ''' <remarks>
        ''' Fixes two instances except that Status is not always set for Design Activity.  Need to check
        ''' with Client Development to find the best way to fix this.
        ''' </remarks>
        Private Sub PreProcessElement(ByVal pnodObject As Xml.XmlElement)
            Dim elemIObject As Xml.XmlElement
            Dim elemIRel As Xml.XmlElement

            'Fix up incoming data for known problems
            elemIObject = CType(pnodObject.SelectSingleNode("IObject"), Xml.XmlElement)

            ' An empty TerminationDate is replaced with the fixed far-future value
            ' "9999/12/31-23:59:59:999". Every element passed here must have an IObject child.
            If elemIObject.GetAttribute("TerminationDate") = "" Then
                elemIObject.SetAttribute("TerminationDate", "9999/12/31-23:59:59:999")
            End If

            'Some objects == things like a BoundingBox that are not really objects may be
            'instantiated.  Ignore them.
            elemIRel = CType(pnodObject.SelectSingleNode("IRel"), Xml.XmlElement)

            If Not elemIRel Is Nothing Then
                ' Empty relationship end OBIDs are filled from UID1 and UID2, which must then be
                ' present. The end checks that follow in both instantiation paths rely on this.
                If elemIRel.GetAttribute("OBID1") = "" Then
                    elemIRel.SetAttribute("OBID1", pnodObject.SelectSingleNode("IRel/@UID1").Value)
                End If

                If elemIRel.GetAttribute("OBID2") = "" Then
                    elemIRel.SetAttribute("OBID2", pnodObject.SelectSingleNode("IRel/@UID2").Value)
                End If
            End If
        End Sub

        Public Function InstantiateObjectIntoContainer(ByVal pobjContainer As IObjectDictionary, ByVal pnodObject As Xml.XmlElement) As Schema.Interface.IObject Implements IDTCSPFSession.InstantiateObjectIntoContainer
            OnEnsureWeHaveScopedByForItem(pnodObject)

            Dim robjObject As Schema.Interface.IObject = Nothing
            Dim strOBID As String

            strOBID = pnodObject.SelectSingleNode("IObject/@OBID").Value
            ' Objects are matched within the given container only, so the same OBID can exist as
            ' separate instances in different containers.
            robjObject = pobjContainer.Item(strOBID)

            If robjObject Is Nothing Then
                robjObject = New SPF.Client.Schema.Model.ClassDefault(Me, pnodObject.Name).IObject
                ' The container is assigned before Refresh, so the refresh runs with the container
                ' already attached.
                robjObject.Container = pobjContainer
                robjObject.Refresh(pnodObject, Me.ConfigurationCreate)

                pobjContainer.Add(robjObject)
            Else
                robjObject.Refresh(pnodObject, Nothing)

            End If

            Return robjObject
        End Function

        Private Sub OnInstantiateStructureInContainer(ByVal pobjContainer As IObjectDictionary, ByVal pobjStructure As StructuredObjectCollection, ByVal pnodStructure As Xml.XmlNodeList)
            Dim objChildObjects As Xml.XmlElement
            Dim objchildobject As Schema.Interface.IObject
            Dim objStructObject As StructuredObject

            For Each objChildObjects In pnodStructure
                ' Unlike OnInstantiateStructure, this has no duplicate filtering and no
                ' master-collection fallback, so every obid must already be in the container.
                objchildobject = pobjContainer.Item(objChildObjects.GetAttribute("obid"))

                objStructObject = pobjStructure.Add(objchildobject)

                For Each objElementAttribute As Xml.XmlAttribute In objChildObjects.Attributes
                    If objElementAttribute.Name.ToUpper() <> "OBID" Then
                        objStructObject.Properties.Add(objElementAttribute.Name, objElementAttribute.Value)
                    End If
                Next

                OnInstantiateStructureInContainer(pobjContainer, CType(objStructObject.Children, StructuredObjectCollection), objChildObjects.SelectNodes("obj"))
            Next

        End Sub

        Public Sub GetSchemaForPropertyDef(ByVal pobjPDef As IObject) Implements IDTCSPFSession.GetSchemaForPropertyDef

            'Exposes Rel to PDef
            Dim objRelDict As IRelDictionary = pobjPDef.GetEnd2Relationships().GetRels("Exposes")

            ' Uses only the first Exposes relationship in which the given object is end 2, and
            ' requests scoped-by data for the UID at its end 1.
            If objRelDict.Count > 0 Then
                Dim objPDef As IObject = CType(objRelDict(0), IRel).GetEnd1

                If objPDef Is Nothing = False Then
                    Dim objInterfaceDefs As New List(Of String)
                    objInterfaceDefs.Add(objPDef.UID)

                    OnCallServerToCaptureIDefs(objInterfaceDefs)
                End If
            End If

        End Sub


        ''' <summary>
        ''' Refresh the ShortcutMethods and ShortcutRelations when accessing the Shortcut Property in Action Handler 
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub RefreshShortcuts() Implements IDTCSPFSession.RefreshShortcuts
            ' The keys are copied before the collections are cleared, because Clear empties the
            ' key collection being read.
            Dim parrIDef As New List(Of String)

            ' Add the IDefs that would call the server to refresh the cached collection of shortcuts
            For Each strIDef As String In mobjShortcutMethods.Keys
                parrIDef.Add(strIDef)
            Next

            'Clear the previous cached collection of shortcuts
            mobjShortcutMethods.Clear()
            mobjShortcutRelations.Clear()

            GetShortCutsForIDefs(parrIDef)
        End Sub

        ''' <summary>
        ''' Call server method to Replace/Evaluate Conditions
        ''' </summary>
        Public Function ReplaceConditions(pstrString As String, pstrOBID As String, pstrDomainUID As String) As String Implements IDTCSPFSession.ReplaceConditions
            ' Only strings containing "&" are sent to the server. All other strings, and any
            ' string whose evaluation fails, are returned unchanged.
            Dim strFinalString As String = pstrString

            'Only call the server to replace conditions if there are some.
            If strFinalString.Contains("&") Then
                Dim objServerRequest As ServerRequest = Me.CreateRequest("EvaluateCondition")

                'Create the XmlElement for the request to be sent to the server
                Dim objDoc As New Xml.XmlDocument
                Dim objReqObjElement As Xml.XmlElement = objDoc.CreateElement("Object")
                objReqObjElement.SetAttribute("OBID", pstrOBID) 'Object's OBID comes here
                ' DomainUID is sent only when non-blank.
                If Not String.IsNullOrWhiteSpace(pstrDomainUID) Then
                    objReqObjElement.SetAttribute("DomainUID", pstrDomainUID)   'Object's DomainUID comes here
                End If
                ' Add the Object to the Request
                objServerRequest.AddQueryElement(objReqObjElement)

                Dim objStringToEvaluate As Xml.XmlElement = objDoc.CreateElement("StringToEvaluate")
                objStringToEvaluate.InnerText = pstrString  'String to evaluate comes here
                ' Add the String to the Request
                objServerRequest.AddQueryElement(objStringToEvaluate)

                ' Execute the Request
                objServerRequest.Execute()

                If Not objServerRequest.HasExceptions() Then
                    strFinalString = objServerRequest.Response.SelectSingleNode("Reply/Result").InnerText
                End If

            End If
            Return strFinalString
        End Function

#Region "Classes used to store internal Session information"
        ''' <summary>
        ''' Return value of RHMExpandAllRelations: the relations found, keyed by edge UID without
        ''' any "DYN_" prefix, and the expanded structure, which stays Nothing when nothing was
        ''' expanded.
        ''' </summary>
        Public Class ExpandAllRelsResults
            Private mobjRelsByEdgeID As New Dictionary(Of String, EdgeDefForRole)
            Private mobjResults As StructuredObjectCollection = Nothing

            Property Results() As StructuredObjectCollection
                Get
                    Return Me.mobjResults
                End Get
                Set(ByVal value As StructuredObjectCollection)
                    Me.mobjResults = value
                End Set
            End Property

            ReadOnly Property RelsByEdgeID() As Dictionary(Of String, EdgeDefForRole)
                Get
                    Return mobjRelsByEdgeID
                End Get
            End Property
        End Class


#End Region

        Public Enum PicklistItemDisplayTypes As Integer
            Name = 0
            Description = 1
            Both = 2
            AutoForNLF = Name
            DescriptionFirst = Description
        End Enum

        ''' <summary>
        ''' UnKnown (0) marks an interface and configuration pair with no cached level.
        ''' GetMethodsAndRelations asks the server only for those pairs.
        ''' </summary>
        Public Enum InterfaceAccessLevel
            UnKnown = 0
            None = 1
            Read = 2
            ReadWrite = 3
            READ_ACCESS = Read
            TERMINATE_ACCESS = ReadWrite
        End Enum
        Public Enum SearchBy As Integer
            Id = 0
            Name = 1
        End Enum

    End Class

End Namespace
