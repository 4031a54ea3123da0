Option Infer On
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SPF.Client.Schema.Collection


Namespace Administration
    ''' <summary>
    ''' Interface used to expose certain properties of an SPFSession object to Win UI.
    ''' </summary>
    ''' <remarks>
    ''' If this interface needs additional members, please add them to the 
    '''  SPFSession class and expose them here.
    ''' </remarks>
    Public Interface IDTCSPFSession

        ''' <summary>
        ''' ReadOnly only stops the dictionary reference being replaced. Callers can still add,
        ''' change or remove entries in the map itself.
        ''' </summary>
        ReadOnly Property DynamicValues As Dictionary(Of String, String)

        ''' <summary>
        ''' args is a CancelEventArgs passed ByRef, so a handler can set Cancel to ask that the
        ''' close be stopped, and can also replace the args object the raiser sees afterwards.
        ''' </summary>
        Event Closing(ByVal sender As SPFSession, ByRef args As CancelEventArgs)
        Event Closed(ByVal sender As SPFSession)
        ''' <summary>
        ''' Carries the same two arguments that OnRelationshipExpand takes.
        ''' </summary>
        Event RelationshipExpanded(ByVal sender As SPFSession, ByVal pobjBaseObject As Schema.Interface.IObject, ByVal pobjRelation As Schema.Model.EdgeDefForRole)
        ''' <summary>
        ''' Carries the same two arguments that OnMethodInvoke takes.
        ''' </summary>
        Event MethodInvoked(ByVal sender As SPFSession, ByVal pobjBaseObject As Schema.Interface.IObject, ByVal pobjMethod As Schema.Model.SPFMethodForRole)
        ''' <summary>
        ''' Delivers the objects wrapped in BaseObjectsEventArgs, while ShowNewObjects takes a plain
        ''' IObjectDictionary.
        ''' </summary>
        Event NewObjects(ByVal sender As SPFSession, ByVal args As Schema.Model.BaseObjectsEventArgs)
        ''' <summary>
        ''' Unlike the other events, sender is typed Object rather than SPFSession, so handlers must
        ''' not assume the session is the sender.
        ''' </summary>
        Event ColumnHeadersRequired(ByVal sender As Object, ByVal e As Schema.Model.ColumnHeadersRequiredEventArgs)
        ''' <summary>
        ''' Takes no arguments and no sender. OnDoParentRepaint is the matching member.
        ''' </summary>
        Event DoParentRepaint()


#Region "Members copied from SPFSession"
        ''' <summary>
        ''' Gets whether or not relationship times should be shown.
        ''' </summary>
        ''' <remarks>
        ''' This is a read-only property, providing access to the DTC-settable
        ''' SPFUserPreferences.ShowRelTimes property.
        ''' </remarks>
        ReadOnly Property ShowRelTimes As Boolean

        ''' <summary>
        ''' Gets or sets a comma delimited string containing the statuses of all of the 
        '''   configurations selected in this session.
        ''' </summary>
        Property SelectedConfigStatuses As String

        ''' <summary>
        ''' Gets the SPFSessionCollection object for this session.
        ''' </summary>
        ReadOnly Property SPFSessionCollection As SPFSessionCollection

        ReadOnly Property MasterCollection As MasterObjectCollection

        ReadOnly Property SPFConnection As SPFConnection

        ReadOnly Property User As Schema.Interface.ISPFLoginUser

        ''' <summary>
        ''' Holds the set of selected configurations. ConfigurationQuery and ConfigurationCreate
        ''' each hold a single configuration.
        ''' </summary>
        ReadOnly Property ConfigurationMultiQuery As Configuration.SPFConfigurationCollection

        ''' <summary>
        ''' Kept separate from ConfigurationCreate, so querying and creating can use different
        ''' configurations.
        ''' </summary>
        Property ConfigurationQuery As Configuration.SPFConfiguration

        Property ConfigurationCreate As Configuration.SPFConfiguration

        Property SessionID As String

        Property ApplyEffectivity As Boolean

        Property EffectivityDate As SPFDate

        Property ChgOBID As String

        Property UseCreateConfigForQuery As Boolean

        Property IgnoreConfig As Boolean

        Property CascadeRHMenus As Boolean

        Property LookAhead As Boolean

        Property PopPropGridOnRHMClick As Boolean

        Property MenuStyle As Forms.VisualMenuStyle

        Property InboxChecklists As Boolean

        ''' <summary>
        ''' Read-only here, so auto-login cannot be switched through this interface.
        ''' </summary>
        ReadOnly Property AutoLogin As Boolean

        Property PicklistItemDisplay As SPFSession.PicklistItemDisplayTypes

        Property ShowDescriptionInTreeview As Boolean

        ''' <summary>
        ''' SPFExpandRelType has no member with value 0, so an unset field of this type holds a
        ''' value that matches no named member.
        ''' </summary>
        Property HyperlinkDestination As Forms.SPFExpandRelType

        Property UserInboxConfigurationFiltering As Boolean

        Property SPFShowAlwaysUpdateReferenceDialog As Boolean

        ''' <summary>
        ''' Whether or not to force uppercase in toolbar.
        ''' </summary>
        Property ForceUcaseInToolbar As Boolean

        ''' <summary>
        ''' Whether or not to display a duplicate tree window for each configuration selected.
        ''' </summary>
        Property DisplayWindowPerConfig As Boolean

        ''' <summary>
        ''' Whether or not to close all tree windows when a change of config selected is made on any one tree.
        ''' </summary>
        Property DestroyWindowsOnConfigChange As Boolean

        ''' <summary>
        ''' Whether or not to freeze all of the packets being querying by configuration.
        ''' </summary>
        Property QueryBySelectedConfigsOnly As Boolean


        ''' <summary>
        ''' Gets or sets SPF Options
        ''' </summary>
        Property SPFOptions As Schema.Interface.IObject

        Property PrintFormVisual As Boolean

        ''' <summary>
        ''' Returns the properties scoped by mappings
        ''' </summary>
        ReadOnly Property PropertiesScopedBy As Dictionary(Of String, String)

        ''' <summary>
        ''' Returns the properties display as mappings
        ''' </summary>
        ReadOnly Property PropertiesDisplayAs As Dictionary(Of String, String)

        ''' <summary>
        ''' Returns the mapping of the scoped by property to the scope uid
        ''' </summary>
        ReadOnly Property PropertiesScopedByUID() As Dictionary(Of String, String)

        ReadOnly Property PropertiesInterfaceUID() As Dictionary(Of String, String)

        ReadOnly Property PropertiesIsRequired() As Dictionary(Of String, Boolean)

        ReadOnly Property InterfacesDisplayAs() As Dictionary(Of String, String)

        ''' <summary>
        ''' Dictionary of the specialisations for the classes.
        ''' </summary>
        ReadOnly Property SpecializedRelDefs As Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' Whether or not this session is allowed to override the max size of data that can be sent to or read from SQL.
        ''' </summary>
        Property OverrideMaxSQLLimit As Boolean

        Property ToolSchemaName As String

        Property ToolSchemaDocument As Xml.XmlDocument

        ''' <summary>
        ''' A version of the schema used just by Win UI but easier to work with.
        ''' </summary>
        ReadOnly Property ClientSchema As ClientSchema

        ''' <summary>
        ''' Sets whether or not to refresh the whole tree when the RHM is clicked.
        ''' </summary>
        Property AutoRefreshOnRHMClick() As Boolean

        Property AutoRefreshInbox() As Boolean

        ''' <summary>
        ''' Store settings so that reversed arrows are available during the session
        ''' </summary>
        Property EdgeLookAheadOff As Boolean

        ''' <summary>
        ''' CaseSensitive and ApplyCaseSensitivity are separate settings. Some
        ''' MultiConfigGetObjectsByName overloads also take pblnApplyCaseSensitivity as an explicit
        ''' argument.
        ''' </summary>
        Property CaseSensitive As Boolean
        Property SuppressMultipleObjectQueryScope As Boolean
        Property ApplyCaseSensitivity() As Boolean


        ''' <summary>
        ''' Controls whether the Interface and Property names should be displayed as defined in the model (false) or 
        '''  should use the DisplayAs value for the GUI (true).
        ''' </summary>
        ''' <remarks>
        ''' In early releases of SPF, the names displayed in the GUI where the names as defined in the model.  
        ''' This was changed at SP1 to use the DisplayAs field so that meaningful names could be displayed to the user.
        ''' </remarks>
        Property GUIDisplayInternalNames As Boolean

        ''' <summary>
        ''' Whether or not to automatically refresh the ToDo-List whenever it is displayed.
        ''' </summary>
        Property AutoTabToDoList As Boolean

        ''' <summary>
        ''' DisplayInternalNames is a separate property from GUIDisplayInternalNames, and the two
        ''' can be set independently.
        ''' </summary>
        Property DisplayInternalNames As Boolean

        ''' <summary>
        ''' Gets the containers from the model for the domain interface.
        ''' </summary>
        ReadOnly Property DomainContainers As Common.Collections.StringArrayCollection


        ''' <summary>
        ''' Gets the default container names.
        ''' </summary>
        Property DomainDefaultContainers As Common.Collections.StringCollection

        ''' <summary>
        ''' This is a parameterized property, so each read must supply the target interface def UID.
        ''' </summary>
        ReadOnly Property ItemsForTargetInterface(ByVal pstrTargetIDefUID As String) As Schema.Collection.IObjectDictionary

        ''' <summary>
        ''' Gets a list of the ClassDefs in the schema which have 'domain' field set to true.
        ''' </summary>
        ReadOnly Property ClassDefsWithDomain As Hashtable

        ReadOnly Property ConfigurationTop As Schema.Interface.IObject

        Property VisualStyle As Integer

        ''' <summary>
        ''' Shortcut methods are keyed by string to a concrete List, while ShortcutRelations below
        ''' is exposed only through IDictionary and IList.
        ''' </summary>
        ReadOnly Property ShortcutMethods As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of SPFSession.ShortcutMethod))

        ReadOnly Property ShortcutRelations As System.Collections.Generic.IDictionary(Of String, System.Collections.Generic.IList(Of Common.Shortcut.ISPFShortcut))

        Property ShortcutsEnabled As Boolean

        Property ShortcutDisplayStyle As Integer

        Property ShortcutLocation As String


        ReadOnly Property AccessibleModules As List(Of String)


        ''' <summary>
        ''' Reading, updating, saving and resetting preferences are separate calls. The XML node is
        ''' fetched by name.
        ''' </summary>
        Function GetUserPreference(ByVal pstrName As String) As Xml.XmlNode
        Sub UpdateUserPreferences(ByVal pnodXmlElement As Xml.XmlElement)
        Sub SaveUserPreferences()
        Sub ResetUserPreferences()

        ''' <summary>
        ''' Gets the Hashtable needed to work out what access a user has on an Object.
        ''' </summary>
        ReadOnly Property InterfaceAccessLevels As Hashtable
        Property ModelessForms As Boolean
        ''' <summary>
        ''' Gets a boolean indicating if the form is being initialized.
        ''' </summary>
        ''' <remarks>If set to TRUE, then ignores period expansions.</remarks>
        Property IsInitializing As Boolean
        Property RoleCollection As Schema.Collection.IObjectDictionary
        ''' <summary>
        ''' DefaultValueAttribute only tells designers and property grids what the default is. It
        ''' does not set the value, so any initial value of 0 has to come from the implementing
        ''' class.
        ''' </summary>
        <CategoryAttribute("Debugging"), DefaultValueAttribute(GetType(Integer), "0")>
        Property DebugLevel As Integer
        ''' <summary>
        ''' As with DebugLevel, the "C:\" default is metadata for property grids only and is not
        ''' assigned by this attribute.
        ''' </summary>
        <CategoryAttribute("Debugging"), DefaultValueAttribute(GetType(String), "C:\")>
        Property DebugLogDirectory As String

        ''' <summary>
        ''' Gets or sets a tag used by the application to identify where the request is coming from.
        ''' </summary>
        ''' <remarks>
        ''' Ths property can be set by the application then sites can open their own Admin tool implementations
        '''  to display alternate server request behaviour in response to which calledFrom (eg. treeview, drag'n'drop)
        '''  the request was initiated from.  
        ''' This is intended to be used as a temporary functional blocking measure until the Admin Tool has the
        '''  ability to allow the administrator to disable certain functionality (see CR-75424).
        ''' </remarks>
        <CategoryAttribute("SmartPlant Foundation")>
        Property CalledFrom As String
        ''' <summary>
        ''' GetNode is overloaded on Boolean versus String. The argument type alone decides which
        ''' node is built.
        ''' </summary>
        Function GetNode(ByVal pblnQuerySelectedConfigsOnly As Boolean) As Xml.XmlNode
        Function GetNode(ByVal pstrOriginalMethodName As String) As Xml.XmlNode

        ''' <summary>
        ''' Access is resolved per interface def and per configuration name.
        ''' AddInterfaceAccessLevels adds entries per configuration from an XML element.
        ''' </summary>
        Function GetUsersAccessToInterfaceDef(ByVal pstrInterfaceDef As String, ByVal pstrConfig As String) As SPFSession.InterfaceAccessLevel
        Sub AddInterfaceAccessLevels(ByVal pelemInterfaces As Xml.XmlElement, ByVal pstrConfig As String)
        Sub OnDoParentRepaint()
        ''' <summary>
        ''' This is a Sub, so any methods and relations it finds are not returned to the caller.
        ''' </summary>
        Sub GetMethodsAndRelations(ByVal pobjBaseObject As Schema.Interface.IObject, ByVal pobjQueryConfig As Configuration.SPFConfiguration, ByVal pblnApplyWorkflowFilter As Boolean)
        Function IsObjectInCreateConfig(ByVal pobjObject As Schema.Interface.IObject) As Boolean
        Function GetQueryConfigBehaviourFromString(ByVal pstrString As String) As QueryRequest.ConfigBehaviour
        Sub Close()
        Sub OnRelationshipExpand(ByVal pobjBaseObject As Schema.Interface.IObject, ByVal pobjRelation As Schema.Model.EdgeDefForRole)
        Sub OnMethodInvoke(ByVal pobjBaseObject As Schema.Interface.IObject, ByVal pobjMethod As Schema.Model.SPFMethodForRole)
        Sub ShowNewObjects(ByVal pobjBaseObjects As Schema.Collection.IObjectDictionary)
        Function GetRelationshipDefinition(ByVal pstrRelDefUID As String) As Schema.Interface.IRelDef
        Sub DeleteCurrentSessionTempFolders()

#End Region


        ReadOnly Property IncludesRelDefs() As Schema.Collection.IObjectDictionary

        ReadOnly Property ClassDefDisplayColumnSets() As Dictionary(Of String, String)

        ''' <summary>
        ''' The second overload takes an explicit calledFrom tag for one request. Compare the
        ''' CalledFrom property on the session.
        ''' </summary>
        Function CreateRequest(ByVal pstrServerAPI As String) As ServerRequest
        Function CreateRequest(ByVal pstrServerAPI As String, ByVal pstrCalledFrom As String) As ServerRequest

        ''' <summary>
        ''' Each further overload narrows the lookup by domain, and optionally fixes the container
        ''' and whether the icon name is fetched.
        ''' </summary>
        Function GetObjectByOBID(ByVal pstrOBID As String) As Schema.Interface.IObject
        Function GetObjectByOBID(ByVal pstrOBID As String, ByVal pstrDomainUID As String) As Schema.Interface.IObject
        Function GetObjectByOBID(ByVal pstrOBID As String, ByVal pstrDomainUID As String, ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary) As Schema.Interface.IObject
        Function GetObjectByOBID(ByVal pstrOBID As String, ByVal pstrDomainUID As String, ByVal pblnGetIconName As Boolean, ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary) As Schema.Interface.IObject
        ''' <summary>
        ''' pobjQueryResult is ByRef, so the implementation may hand back a different QueryResult
        ''' instance than the one passed in.
        ''' </summary>
        Function ExecuteQueryByOBIDs(ByRef pobjQueryResult As QueryResult, ByVal pobjQueryConfig As Configuration.SPFConfiguration) As Schema.Collection.IObjectDictionary
        Function GetObjectByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String) As Schema.Interface.IObject
        Function GetObjectByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary) As Schema.Interface.IObject
        Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String) As Schema.Collection.IObjectDictionary
        Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary) As Schema.Collection.IObjectDictionary
        Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String) As Schema.Collection.IObjectDictionary
        Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary) As Schema.Collection.IObjectDictionary
        ''' <summary>
        ''' pblnRestrictToMaxLimit is set per call. OverrideMaxSQLLimit is the session-wide setting
        ''' for the size limit.
        ''' </summary>
        Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pblnRestrictToMaxLimit As Boolean) As Schema.Collection.IObjectDictionary
        Function GetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pblnRestrictToMaxLimit As Boolean, ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary) As Schema.Collection.IObjectDictionary
        Function GetObjectsByNameAndDescription(ByVal pstrName As String, ByVal pstrDescription As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary) As Schema.Collection.IObjectDictionary
        Function GetObjectsByNameAndDescription(ByVal pstrName As String, ByVal pstrDescription As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String) As Schema.Collection.IObjectDictionary
        Function GetObjectsByNameAndDescription(ByVal pstrName As String, ByVal pstrDescription As String, ByVal pstrInterfaceDefUID As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pblnRestrictToMaxLimit As Boolean, ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary) As Schema.Collection.IObjectDictionary
        ''' <summary>
        ''' When pblnCountOnly is set, the caller is asking for a count rather than the objects
        ''' themselves.
        ''' </summary>
        Function MultiConfigGetObjectsByName(ByVal pblnCountOnly As Boolean, ByVal pstrName As String, ByVal pstrInterfaceName As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pblnRestrictToMaxLimit As Boolean, ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, ByVal pobjGUIItem As Schema.Interface.ISPFGUIAccessControl) As MultiConfigQueryResult
        Function MultiConfigGetObjectsByName(ByVal pblnCountOnly As Boolean, ByVal pstrName As String, ByVal pstrInterfaceName As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pblnRestrictToMaxLimit As Boolean, ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, ByVal pobjGUIItem As Schema.Interface.ISPFGUIAccessControl, ByVal pblnApplyCaseSensitivity As Boolean) As MultiConfigQueryResult
        Function MultiConfigGetObjectsByNameAndDescription(ByVal pblnCountOnly As Boolean, ByVal pstrName As String, ByVal pstrDescription As String, ByVal pstrInterfaceName As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pblnRestrictToMaxLimit As Boolean, ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, ByVal pobjGUIItem As Schema.Interface.ISPFGUIAccessControl, ByVal pblnApplyCaseSensitivity As Boolean) As MultiConfigQueryResult
        ''' <summary>
        ''' ByRef, so the result object held by the caller may be replaced as well as filled in.
        ''' </summary>
        Sub ExecuteMulticonfigQueryByOBIDs(ByRef pobjQueryResult As MultiConfigQueryResult)
        Sub ExecuteMulticonfigQueryByOBIDs(ByRef pobjQueryResult As MultiConfigQueryResult, ByVal pstrColumnSetUID As String)
        ''' <summary>
        ''' Takes a TerminatedItemsQueryResult rather than a MultiConfigQueryResult, and may replace
        ''' it because it is passed ByRef.
        ''' </summary>
        Sub ExecuteMultiConfigQueryByOBIDsLookdown(ByRef pobjQueryResult As TerminatedItemsQueryResult)
        ''' <summary>
        ''' pintPageCount, the one-window flag and pblnHonourQueryLimit are fixed for the whole
        ''' paged query when it is started.
        ''' </summary>
        Function PageQueryMultiConfigGetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceName As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, ByVal pobjGUIItem As Schema.Interface.ISPFGUIAccessControl, ByVal pintPageCount As Integer, ByVal pblnDisplayInOneWindow As Boolean, ByVal pblnHonourQueryLimit As Boolean) As MultiConfigPageQueryResult
        Function PageQueryMultiConfigGetObjectsByName(ByVal pstrName As String, ByVal pstrInterfaceName As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, ByVal pobjGUIItem As Schema.Interface.ISPFGUIAccessControl, ByVal pintPageCount As Integer, ByVal pblnDisplayInOneWindow As Boolean, ByVal pblnHonourQueryLimit As Boolean, ByVal pblnDisplayInLightView As Boolean) As MultiConfigPageQueryResult
        Function PageQueryMultiConfigGetObjectsByNameAndDescription(ByVal pstrName As String, ByVal pstrDescription As String, ByVal pstrInterfaceName As String, ByVal pstrColumnSetName As String, ByVal pstrMethodUID As String, ByVal pstrQueryPropComparison As String, ByVal pobjConfigBehaviour As QueryRequest.ConfigBehaviour, ByVal pobjGUIItem As Schema.Interface.ISPFGUIAccessControl, ByVal pintPageCount As Integer, ByVal pblnDisplayInOneWindow As Boolean, ByVal pblnHonourQueryLimit As Boolean, ByVal pblnDisplayInLightView As Boolean) As MultiConfigPageQueryResult
        Function GetObjectsByUID(ByVal pstrUID As String) As Schema.Collection.IObjectDictionary
        Function GetObjectsByUID(ByVal pstrUID As String, ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary) As Schema.Collection.IObjectDictionary
        Function GetObjectByUIDAndDomain(ByVal pstrUID As String, ByVal pstrDomain As String) As Schema.Interface.IObject
        Function GetObjectByUIDAndDomain(ByVal pstrUID As String, ByVal pstrDomain As String, ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary) As Schema.Interface.IObject
        ''' <summary>
        ''' rintSortColumnIndex is ByRef, so the implementation can write back the index of the
        ''' column to sort by.
        ''' </summary>
        Function MultiConfigExpandRelation(ByVal pobjObject As Schema.Interface.IObject, ByVal pstrRelation As String, ByVal pstrColumnSetName As String, ByVal pobjQueryConfig As Configuration.SPFConfiguration, ByRef rintSortColumnIndex As Integer) As Schema.Collection.StructuredObjectCollection
        Function MultiConfigExpandRelation(ByVal pobjObject As Schema.Interface.IObject, ByVal pstrRelation As String, ByVal pstrColumnSetName As String, ByVal pobjQueryConfig As Configuration.SPFConfiguration) As Schema.Collection.StructuredObjectCollection
        ''' <summary>
        ''' This container is the general IObjectDictionary, while the GetObjectBy overloads take a
        ''' ContainerObjectDictionary.
        ''' </summary>
        Function MultiConfigExpandRelation(ByVal pobjObject As Schema.Interface.IObject, ByVal pstrRelation As String, ByVal pstrColumnSetName As String, ByVal pobjQueryConfig As Configuration.SPFConfiguration, ByVal pobjContainer As Schema.Collection.IObjectDictionary, ByRef rintSortColumnIndex As Integer) As Schema.Collection.StructuredObjectCollection
        ''' <summary>
        ''' pblnByPassAccessControl and pblnRestrictedQuery are only exposed on this overload.
        ''' Callers of the shorter overloads cannot choose them.
        ''' </summary>
        Function MultiConfigExpandRelation(ByVal pobjObject As Schema.Interface.IObject, ByVal pstrRelation As String, ByVal pstrColumnSetName As String, ByVal pobjQueryConfig As Configuration.SPFConfiguration, ByVal pobjContainer As Schema.Collection.IObjectDictionary, ByRef rintSortColumnIndex As Integer, ByVal pblnByPassAccessControl As Boolean, ByVal pblnRestrictedQuery As Boolean) As Schema.Collection.StructuredObjectCollection
        ''' <summary>
        ''' pblnSuppressWarnings lets a caller expand without the user being shown warning messages.
        ''' </summary>
        Function RHMExpandRelation(ByVal pobjObject As Schema.Interface.IObject, ByVal pstrRelation As String, ByVal pobjEdgeDef As Schema.Interface.IEdgeDef, ByVal pstrColumnSetName As String, ByVal pobjQueryConfig As Configuration.SPFConfiguration, ByRef rintSortColumnIndex As Integer, ByVal pblnSuppressWarnings As Boolean) As Schema.Collection.StructuredObjectCollection
        Function RHMExpandAllRelations(ByVal pobjObject As Schema.Interface.IObject, ByVal pobjQueryConfig As Configuration.SPFConfiguration) As SPFSession.ExpandAllRelsResults
        Function InstantiateContainer(ByVal pnodContainer As Xml.XmlNode) As Schema.Collection.ObjectDictionary
        Function InstantiateObjects(ByVal pnodObjects As Xml.XmlNodeList) As Schema.Collection.ObjectDictionary
        Function InstantiateObject(ByVal pnodObject As Xml.XmlElement) As Schema.Interface.IObject
        ''' <summary>
        ''' pblnFromXMLFile distinguishes objects read from a file from those read from a server
        ''' response.
        ''' </summary>
        Function InstantiateObject(ByVal pnodObject As Xml.XmlElement, ByVal pblnFromXMLFile As Boolean) As Schema.Interface.IObject
        ''' <summary>
        ''' This returns a ContainerObjectDictionary, while the overload that takes an existing
        ''' container returns a plain ObjectDictionary.
        ''' </summary>
        Function InstantiateObjectsInToContainer(ByVal pnodObjects As Xml.XmlNodeList) As Schema.Collection.ContainerObjectDictionary
        Function InstantiateObjectsInToContainer(ByVal pobjContainer As Schema.Collection.IObjectDictionary, ByVal pnodObjects As Xml.XmlNodeList) As Schema.Collection.ObjectDictionary
        Function InstantiateObjectIntoContainer(ByVal pobjContainer As Schema.Collection.IObjectDictionary, ByVal pnodObject As Xml.XmlElement) As Schema.Interface.IObject
        Sub GetSchemaForPropertyDef(ByVal pobjPDef As Schema.Interface.IObject)
        Sub RefreshShortcuts()
        ''' <summary>
        ''' Takes a list of value names. DynamicValues is the string map exposed by the session.
        ''' </summary>
        Sub ResolveDynamicValues(ByVal pobjValuesToResolve As List(Of String))
        ''' <summary>
        ''' This property is settable, so the core data service used by the session can be swapped
        ''' at run time.
        ''' </summary>
        Property SPFCoreService As CoreServices.ISPFCoreDataService
        Function ReplaceConditions(ByVal pstrString As String, ByVal pstrOBID As String, ByVal pstrDomainUID As String) As String

        ReadOnly Property ColumnHeaderCollectionGroup As Schema.Collection.ISPFColumnSetDictionary
        ReadOnly Property ImagesDir As String

        Property MaximizeFileWindow As Boolean

        ''' <summary>
        ''' Connection has the same type as SPFConnection. Both are exposed on this interface.
        ''' </summary>
        ReadOnly Property Connection As SPFConnection


    End Interface
End Namespace
