Imports SPF.Client.Administration
Imports SPF.Common
Imports System.Text
Imports System.Xml

Namespace Schema.Interface

    Public Class IObject : Inherits SPF.Client.Schema.Model.InterfaceBase
        Implements IHasXmlNode
        Implements SmartComponentModel.ISmartComponent

#Region "Fields"

        Public Event PropertyValueChange(sender As IObject, e As SPF.Client.Schema.Model.PropertyValueEventArgs)
        Public Event AttributeValueChanged(ByVal obj As SmartComponentModel.ISmartAttribute) Implements SmartComponentModel.ISmartComponent.AttributeValueChanged
        Public Event AttributeBackColorChanged(ByVal obj As SmartComponentModel.ISmartAttribute) Implements SmartComponentModel.ISmartComponent.AttributeBackColorChanged
        Public Event AttributeReadOnlyChanged(ByVal obj As SmartComponentModel.ISmartAttribute) Implements SmartComponentModel.ISmartComponent.AttributeReadOnlyChanged
        ''' <summary>
        ''' This is raised with Me, which cannot be assigned. A handler that sets the ByRef argument
        ''' to another object does not change this instance.
        ''' </summary>
        Public Event Refreshed(ByRef value As IObject)
        Public Event Deleted(ByRef value As IObject)
        Public Event Terminated(ByRef value As IObject)
        ''' <summary>
        ''' Handlers may change pblnIsReadonly, and IsPropertyReadOnly returns the value left after
        ''' all handlers have run.
        ''' </summary>
        Public Event IsGUIPropertyReadOnly(pobjProperty As Model.Property, ByRef pblnIsReadonly As Boolean)

        Private mtypStatus As SPF.Client.Schema.Model.ObjectStatus = SPF.Client.Schema.Model.ObjectStatus.None
        Private mobjEdgeDefsForRole As SPF.Client.Schema.Model.EdgeDefForRoleCollection
        Private mobjSPFMethodsForRole As SPF.Client.Schema.Model.SPFMethodForRoleCollection
        Private Const SHOW_ALL_RELATIONSHIPS As String = "Show All Relationships"
        Private mstrClassDefinitionUID As String
        ''' <summary>
        ''' This collection will only be popuated by a call to GetComplexObjects. It will contain the complex objects for the object provided it is an instance of an IRel
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjIncludesObjects As SPF.Client.Schema.Collection.IObjectDictionary
        Private mobjEnd1Relations As SPF.Client.Schema.Collection.RelDictionary
        Private mobjEnd2Relations As SPF.Client.Schema.Collection.RelDictionary
        Private mblnIsOutOfDate As Boolean = False
        Private mblnIsInMasterCollection As Boolean
        Private mstrDuplicateOBID As String
        Private mcolAttributes As SPF.Client.Schema.Model.AttributeCollection
        Private mblnIsDummyObject As Boolean = False
        Private mblnIsInitalising As Boolean = False
        ''' <summary>
        ''' Holds relationship definition UIDs prefixed "+" for UID1To2 expansions and "-" for
        ''' UID2To1.
        ''' </summary>
        Private mobjExpandedPathDefs As Specialized.StringCollection
        'Set in getdefaults
        Private mobjDefaultEdgeDefs As Collection.IObjectDictionary
        Private mobjDefaultGraphDefs As Collection.IObjectDictionary
        Private mobjDefaultMethod As Model.SPFMethodForRole
        Private mblnDisposed As Boolean = False
        Private mobjContainer As SPF.Client.Schema.Collection.IObjectDictionary
        Private mobjComplexObjects As SPF.Client.Schema.Collection.IObjectDictionary
        Private mblnGettingNodeText As Boolean = False
        Private mstrDefaultMethodUID As String
        Private mdicDynRelAttributes As Dictionary(Of String, SmartComponentModel.ISmartAttribute)
        Private mdicDynObjAttributes As Dictionary(Of String, SmartComponentModel.ISmartAttribute)
        ''' <summary>
        ''' If you set this property to true the object will not raise the refreshed event. This is used when returing objects from the database so that targetAdd / add are working completed before raising the refreshed event
        ''' </summary>
        ''' <remarks></remarks>
        Private mblnSuppressRefresh As Boolean = False

#End Region


#Region "Interface for an object instance"

        Public Sub New(pobjParent As SPF.Client.Schema.Model.ClassBase)
            MyBase.New("IObject", pobjParent)
            ' The attribute collection and the expanded-path list are created here so they are
            ' never Nothing. InValidate and IsPathDefExpanded use them without checks.
            Me.mcolAttributes = New SPF.Client.Schema.Model.AttributeCollection(Me)
            Me.mobjExpandedPathDefs = New System.Collections.Specialized.StringCollection
        End Sub

        Protected Overrides Sub OnInitialiseProperties()
        End Sub


        Public ReadOnly Property Type() As SmartComponentModel.ISmartAttribute Implements SmartComponentModel.ISmartComponent.Type
            Get
                ' Each call returns a new read-only attribute wrapping the class definition UID.
                ' Its setters ignore assigned values.
                Return New ClassDefinitionUIDAttribute(Me.ClassDefinitionUID)
            End Get
        End Property

        ''' <summary>
        ''' Returns true when the object is is in the process of being refreshed and initalized from its xml node.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsInitialising() As Boolean
            Get
                Return mblnIsInitalising
            End Get
        End Property

        Public Property Status() As SPF.Client.Schema.Model.ObjectStatus
            Get
                Return mtypStatus
            End Get
            Set(ByVal Value As SPF.Client.Schema.Model.ObjectStatus)
                mtypStatus = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the unique key of the item in the collection
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property UniqueKey() As String
            Get
                Return Me.OBID
            End Get
        End Property

        Public Overridable ReadOnly Property IconName() As String
            Get
                ' DynIconName is used when present, and the class definition UID otherwise.
                If Me.Properties.Contains("DynIconName") Then
                    Return Me.Properties("DynIconName").ToString
                Else
                    Return Me.ClassDefinitionUID
                End If
            End Get
        End Property

        Public ReadOnly Property DefaultMethod() As Model.SPFMethodForRole
            Get
                ' The UID comes from the Defaults node in OnSetXmlNode, and the method is resolved
                ' lazily. mobjSPFMethodsForRole is read without a Nothing check, so methods must
                ' already be loaded when a default UID is set. The first complex object other than
                ' this one that has the method supplies it, and the result is cached. Nothing is
                ' returned when no object has it.
                If Me.mobjDefaultMethod Is Nothing AndAlso Not String.IsNullOrEmpty(Me.mstrDefaultMethodUID) Then
                    Me.mobjDefaultMethod = Me.mobjSPFMethodsForRole.Item(Me.mstrDefaultMethodUID)
                    'Could be not applicable to the current instance so need to loop through the complex objects seeing if any have the method
                    If Me.mobjDefaultMethod Is Nothing Then
                        'Get the complex object method
                        Dim pobjIObject As IObject
                        For Each pobjIObject In Me.GetComplexObjects()
                            If Not pobjIObject.OBID = Me.OBID Then
                                If Not pobjIObject.mobjSPFMethodsForRole Is Nothing Then
                                    Me.mobjDefaultMethod = pobjIObject.mobjSPFMethodsForRole.Item(Me.mstrDefaultMethodUID)
                                    If Not Me.mobjDefaultMethod Is Nothing Then
                                        Exit For    'Have found a complex object with the method we want
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
                Return Me.mobjDefaultMethod
            End Get
        End Property

        Public ReadOnly Property DefaultEdgeDefs() As Schema.Collection.IObjectDictionary
            Get
                Return Me.mobjDefaultEdgeDefs
            End Get
        End Property

        Public ReadOnly Property DefaultGraphDefs() As Schema.Collection.IObjectDictionary
            Get
                Return Me.mobjDefaultGraphDefs
            End Get
        End Property

        ''' <summary>
        ''' Read only property used in the ObjectDictionary collection to highlight if the already exists in the Master Collection.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' This is not used but has been kept as other code might reference.
        ''' </remarks>
        Protected Friend Property IsInMasterCollection() As Boolean
            Get
                Return Me.mblnIsInMasterCollection
            End Get
            Set(ByVal Value As Boolean)
                Me.mblnIsInMasterCollection = Value
            End Set
        End Property

        Public Property IsOutOfDate() As Boolean
            Get
                Return Me.mblnIsOutOfDate
            End Get
            Set(ByVal Value As Boolean)
                Me.mblnIsOutOfDate = Value
            End Set
        End Property

        ''' <summary>
        ''' Upper Case no instance to the class
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsDummyObject() As Boolean
            Get
                Return Me.mblnIsDummyObject
            End Get
            Set(ByVal Value As Boolean)
                Me.mblnIsDummyObject = Value
            End Set
        End Property

        Public ReadOnly Property Attributes() As SPF.Client.Schema.Model.AttributeCollection
            Get
                Return Me.mcolAttributes
            End Get
        End Property

        Public ReadOnly Property DynRelAttributes() As Dictionary(Of String, SmartComponentModel.ISmartAttribute)
            Get
                If Me.mdicDynRelAttributes Is Nothing Then
                    Me.mdicDynRelAttributes = New Dictionary(Of String, SmartComponentModel.ISmartAttribute)
                End If
                Return Me.mdicDynRelAttributes
            End Get
        End Property

        Public ReadOnly Property DynObjAttributes() As Dictionary(Of String, SmartComponentModel.ISmartAttribute)
            Get
                If Me.mdicDynObjAttributes Is Nothing Then
                    Me.mdicDynObjAttributes = New Dictionary(Of String, SmartComponentModel.ISmartAttribute)
                End If
                Return Me.mdicDynObjAttributes
            End Get
        End Property

        Public ReadOnly Property SupportsAttributes() As Boolean Implements SmartComponentModel.ISmartComponent.SupportsAttributes
            Get
                'Everything should return attributes now !!
                Return True
            End Get
        End Property

        Public ReadOnly Property SupportsChildren() As Boolean Implements SmartComponentModel.ISmartComponent.SupportsChildren
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Children() As SmartComponentModel.ISmartComponentCollection Implements SmartComponentModel.ISmartComponent.Children
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ISmartComponent_Attributes() As SmartComponentModel.ISmartAttributeCollection Implements SmartComponentModel.ISmartComponent.Attributes
            Get
                Return Me.Attributes
            End Get
        End Property

        Private ReadOnly Property ISmartComponent_Name As SmartComponentModel.ISmartAttribute Implements SmartComponentModel.ISmartComponent.Name
            Get
                Return New SmartComponents.SmartAttributeBase("Name", "Name", Me.Name)
            End Get
        End Property

        Private ReadOnly Property ISmartComponent_DisplayName As SmartComponentModel.ISmartAttribute Implements SmartComponentModel.ISmartComponent.DisplayName
            Get
                ' The display name is the same attribute as Name.
                Return Me.ISmartComponent_Name
            End Get
        End Property

        Private ReadOnly Property ISmartComponent_Description As SmartComponentModel.ISmartAttribute Implements SmartComponentModel.ISmartComponent.Description
            Get
                Return New SmartComponents.SmartAttributeBase("Description", "Description", Me.Description)
            End Get
        End Property

        Private ReadOnly Property ISmartComponent_Icon As SmartComponentModel.ISmartAttribute Implements SmartComponentModel.ISmartComponent.Icon
            Get
                Return New SmartComponents.SmartAttributeBase("IconName", "IconName", Me.IconName)
            End Get
        End Property


#End Region


#Region "Inline functions used to access the properties collection refelected on the interface at runtime"

        Public ReadOnly Property OBID() As String
            Get
                Return Me.GetPropertyStringOrBlank("OBID")
            End Get
        End Property

        Public ReadOnly Property UID() As String
            Get
                Return Me.GetPropertyStringOrBlank("UID")
            End Get
        End Property

        Public Property Name() As String
            Get
                Return Me.GetPropertyStringOrBlank("Name")
            End Get
            Set(value As String)
                Me.Properties("Name").SetValue(value)
            End Set
        End Property

        Public Property Description() As String
            Get
                Dim strDescription As String
                strDescription = Me.GetPropertyStringOrBlank("Description")
                If Not strDescription Is Nothing Then
                    ' Everything from "~C~" onwards is cut off, so "Feed pump~C~extra" returns
                    ' "Feed pump".
                    If strDescription.IndexOf("~C~") > -1 Then
                        strDescription = strDescription.Substring(0, strDescription.IndexOf("~C~"))
                    End If
                Else
                    strDescription = ""
                End If
                Return strDescription
            End Get
            Set(value As String)
                Me.Properties("Description").SetValue(value)
            End Set
        End Property

        Public Property Config() As String
            Get
                Return Me.GetPropertyStringOrBlank("Config")
            End Get
            Set(value As String)
                Me.Properties("Config").SetValue(value)
            End Set
        End Property

        Public Property DomainUID() As String
            Get
                Return Me.GetPropertyStringOrBlank("DomainUID")
            End Get
            Set(value As String)
                Me.Properties("DomainUID").SetValue(value)
            End Set
        End Property

        Public ReadOnly Property CreationUser() As String
            Get
                Return Me.GetPropertyDisplayString("CreationUser")
            End Get
        End Property

        Public ReadOnly Property CreationDate() As SPFDate
            Get
                Return Me.Properties("CreationDate").ToDate
            End Get
        End Property

        Public ReadOnly Property TerminationDate() As SPFDate
            Get
                Return Me.Properties("TerminationDate").ToDate
            End Get
        End Property

        Public ReadOnly Property TerminationUser() As String
            Get
                Return Me.GetPropertyDisplayString("TerminationUser")
            End Get
        End Property

        ''' <summary>
        ''' Updated in set method Refresh and also when you update the property
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property LastUpdatedDate() As SPFDate
            Get
                Return Me.Properties("LastUpdatedDate").ToDate
            End Get
            Set(ByVal Value As SPFDate)
                Me.Properties("LastUpdatedDate").SetValue(Value)
            End Set
        End Property


#End Region

#Region "Simple Property Accessors and Setters"

        Public ReadOnly Property SPFSession() As SPF.Client.Administration.SPFSession
            Get
                Return Me.GetClass.SPFSession
            End Get
        End Property


        Public ReadOnly Property Interfaces() As Schema.Model.InterfaceDictionary
            Get
                Return Me.mobjParent.Interfaces
            End Get
        End Property

        ''' <summary>
        ''' This default property means obj(config) returns the interfaces the user may read in that
        ''' configuration. READ and TERMINATE access both count as readable.
        ''' </summary>
        Default Public ReadOnly Property ReadAccessInterfaces(ByVal pstrConfig As String) As SPF.Client.Schema.Model.InterfaceDictionary
            Get
                Dim pcolInterfaces As SPF.Client.Schema.Model.InterfaceDictionary
                Dim pcolUnknownInterfaces As SPF.Client.Schema.Model.InterfaceDictionary

                'If I am just a schema object then just return all of my interfaces.
                If Me.IsDummyObject Then
                    ' Dummy objects return every interface without any access check.
                    Return Me.Interfaces
                End If

                pcolUnknownInterfaces = New SPF.Client.Schema.Model.InterfaceDictionary(Me.mobjParent)
                pcolInterfaces = New SPF.Client.Schema.Model.InterfaceDictionary(Me.mobjParent)

                For Each pobjInterface As Schema.Model.IInterface In Me.Interfaces
                    Select Case Me.SPFSession.GetUsersAccessToInterfaceDef(pobjInterface.InterfaceDefinitionUID, pstrConfig)
                        Case SPFSession.InterfaceAccessLevel.UnKnown
                            'Add to the unknown interfaces so that we know to see if we can get the access
                            pcolUnknownInterfaces.Add(pobjInterface)
                        Case SPFSession.InterfaceAccessLevel.READ_ACCESS, SPFSession.InterfaceAccessLevel.TERMINATE_ACCESS
                            pcolInterfaces.Add(pobjInterface)
                    End Select
                Next

                ' Interfaces whose access is unknown are resolved in one request and then checked
                ' again. Any interface still unknown afterwards is left out.
                If pcolUnknownInterfaces.Count > 0 Then
                    Me.GetInterfaceAccessInfo(pcolUnknownInterfaces, pstrConfig)

                    'Add the interfaces we can now read.
                    For Each pobjInterface As SPF.Client.Schema.Model.IInterface In pcolUnknownInterfaces
                        Select Case Me.SPFSession.GetUsersAccessToInterfaceDef(pobjInterface.InterfaceDefinitionUID, pstrConfig)
                            Case SPFSession.InterfaceAccessLevel.READ_ACCESS, SPFSession.InterfaceAccessLevel.TERMINATE_ACCESS
                                pcolInterfaces.Add(pobjInterface)
                        End Select
                    Next

                End If

                'Return the interfaces that we can read access.
                Return pcolInterfaces

            End Get
        End Property

        Public Property ClassDefinitionUID() As String
            Get
                Return Me.mstrClassDefinitionUID
            End Get
            Set(ByVal Value As String)
                Me.mstrClassDefinitionUID = Value
            End Set
        End Property

        Public ReadOnly Property ExpandedPathDefs As System.Collections.Specialized.StringCollection
            Get
                Return Me.mobjExpandedPathDefs
            End Get
        End Property

        Public Property Container() As SPF.Client.Schema.Collection.IObjectDictionary
            Get
                Return Me.mobjContainer
            End Get
            Set(value As SPF.Client.Schema.Collection.IObjectDictionary)
                Me.mobjContainer = value
            End Set
        End Property


        Public Property ContainerID() As String
            Get
                Return Me.GetPropertyStringOrBlank("ContainerID")
            End Get
            Set(ByVal value As String)
                Me.Properties("ContainerID").SetValue(value)
            End Set
        End Property

        Public ReadOnly Property InternalName() As String
            Get
                If Me.Properties.Contains("Name") Then
                    Return Me.Properties("Name").ToString
                Else
                    Return Me.Name
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns true or false depending on the SPFSession.GUIDisplayInternalNames setting
        ''' This will return the value from the ISPFGUIDisplay interface or the Name of an ISchema Object 
        ''' </summary>
        ''' <value>If SPFSession.GUIDisplayInternalNames is true then IObject.Name is returned otherwise the value from the ISPFGUIDisplay interface</value>
        ''' <returns>If SPFSession.GUIDisplayInternalNames is true then IObject.Name is returned otherwise the value from the ISPFGUIDisplay interface</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GUIDisplayAs() As String
            Get
                Dim strGUIDisplayAs As String = ""
                ' With internal names hidden, the order is SPFGUIDisplayAs, then the ISchemaObj
                ' DisplayName (or Name for IEnumEnum without one), then Description, Name and UID.
                ' With internal names shown, the order is Name, Description and UID.
                If Me.SPFSession.GUIDisplayInternalNames = False Then
                    If Me.Interfaces.Contains("ISPFGUIDisplay") Then
                        Dim pobjInterface As SPF.Client.Schema.Model.IInterface = Me.Interfaces.Item("ISPFGUIDisplay", False)
                        Dim pobjProperty As SPF.Client.Schema.Model.Property = pobjInterface.Properties.Item("SPFGUIDisplayAs", False)
                        If pobjProperty IsNot Nothing Then
                            If pobjProperty.ToString <> "" Then
                                strGUIDisplayAs = pobjProperty.ToDisplayString
                            End If
                        End If
                    Else
                        If Me.Interfaces.Contains("ISchemaObj") Then
                            Dim pobjInterface As SPF.Client.Schema.Model.IInterface = Me.Interfaces.Item("ISchemaObj", False)
                            Dim pobjProperty As SPF.Client.Schema.Model.Property = pobjInterface.Properties.Item("DisplayName", False)
                            If pobjProperty IsNot Nothing Then
                                If pobjProperty.ToString <> "" Then
                                    strGUIDisplayAs = pobjProperty.ToDisplayString
                                End If
                            Else
                                If Me.Interfaces.Contains("IEnumEnum") Then
                                    strGUIDisplayAs = Me.Name
                                End If
                            End If
                        End If
                    End If

                    If strGUIDisplayAs = "" Then
                        strGUIDisplayAs = Me.Description

                        If strGUIDisplayAs = "" Then
                            strGUIDisplayAs = Me.Name
                        End If

                        If String.IsNullOrWhiteSpace(strGUIDisplayAs) Then
                            strGUIDisplayAs = Me.UID
                        End If

                    End If

                Else
                    strGUIDisplayAs = Me.Name
                    If String.IsNullOrWhiteSpace(strGUIDisplayAs) Then
                        strGUIDisplayAs = Me.Description
                    End If

                    If String.IsNullOrWhiteSpace(strGUIDisplayAs) Then
                        strGUIDisplayAs = Me.UID
                    End If

                End If
                Return strGUIDisplayAs
            End Get
        End Property

        Public ReadOnly Property ImageFullPathName() As String
            Get
                ' "Query" is the image name used when there is no DynIconName attribute. The name
                ' is joined to the session's images directory.
                Dim strImageName As String = "Query"
                If Me.Attributes("DynIconName") IsNot Nothing Then
                    strImageName = Me.Attributes("DynIconName").DisplayValue
                End If
                Return System.IO.Path.Combine(Me.SPFSession.ImagesDir, strImageName)
            End Get
        End Property

#End Region


#Region "Methods"

        ''' <summary>
        ''' This is the string displayed in the treeview tooltip
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ObjectDisplayInfo() As String
            Get
                Return Me.GetNodeText
            End Get
        End Property

        ''' <summary>
        ''' Default of Fasle, if True then the parent collection will not raise the refresh event.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SuppressRefresh() As Boolean
            Get
                Return Me.mblnSuppressRefresh
            End Get
            Set(ByVal Value As Boolean)
                Me.mblnSuppressRefresh = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the display string of the Name property
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property OverrideDisplayName() As String
            Get
                Return Me.Properties("Name").ToDisplayString()
            End Get
        End Property

        ''' <summary>
        ''' Returns true if the object has an interface with the given name
        ''' </summary>
        ''' <param name="pstrInterfaceDefinitionUID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function ContainsInterface(ByVal pstrInterfaceDefinitionUID As String) As Boolean
            Return Me.Interfaces.Contains(pstrInterfaceDefinitionUID)
        End Function

        Public Overridable Sub AddInterface(ByVal pstrInterfaceDefinitionUID As String)
            Me.Interfaces.Add(pstrInterfaceDefinitionUID)
        End Sub


        Public Overridable Function ToInterface(ByVal pstrInterfaceDefinitionUID As String) As Schema.Model.IInterface
            Return Me.Interfaces.Item(pstrInterfaceDefinitionUID)
        End Function

        Private Function SetCascadeNameForComplexObjects(ByVal pobjComplexRels As Model.EdgeDefForRoleCollection) As Model.EdgeDefForRoleCollection
            Return pobjComplexRels
        End Function

        Private Function GetAttributeName(ByVal pnodBOData As XmlElement) As String
            Dim strName As String
            Dim intPosition As Integer

            'First of all get the name of the property
            strName = pnodBOData.GetAttribute("in")

            ' Returns the text after the last backslash of the "in" attribute, so "A\B\Name" gives
            ' "Name". A value without a backslash is returned whole.
            intPosition = strName.LastIndexOf("\"c)
            If intPosition = -1 Then
                'No '\' so just return the name
                Return strName
            Else
                Return strName.Substring(intPosition + 1)
            End If

        End Function

        Public Function GetStructure() As SPF.Client.Schema.Model.StructuredObject
            Return New Model.StructuredObject(Me)
        End Function

        Public Function IsTypeOf(ByVal pstrInterfaceDefUID As String) As Boolean
            Return Me.Interfaces.Contains(pstrInterfaceDefUID)
        End Function


        ''' <summary>
        ''' Called when we know this item, its related objects will need refreshing at a later data when selected
        ''' i.e. the default methods/ edges will need refreshing for they may be configuration specific.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub InValidate()
            'This item will now need refreshing
            Me.IsOutOfDate = True

            'When we select this item again this will force a call to get the defaults and the relationships
            Me.mobjSPFMethodsForRole = Nothing
            ' Clearing both caches makes the next GetMethods or GetRelations call invoke
            ' GetMethodsAndRelations again, because both refetch when their cache is Nothing.
            Me.mobjEdgeDefsForRole = Nothing

            Me.mobjExpandedPathDefs.Clear()

            'Termination a Rel, the 2 objects will no longer bridge the relationship..
            'When they are expanded later we will need to call the server as they
            'are out of date..
            If Me.ClassDefinitionUID = "Rel" Then
                ' Invalidating a relationship detaches it from its ends' cached collections and
                ' removes its definition's entry from each end's expanded list ("+" at End 1, "-" at End 2).
                Dim pobjRelInterface As IRel
                pobjRelInterface = CType(Me.Interfaces.Item("IRel"), IRel)
                If Not pobjRelInterface.GetEnd1() Is Nothing Then
                    Dim pobjEnd1 As IObject = pobjRelInterface.GetEnd1()
                    pobjEnd1.GetEnd1Relationships().Remove(pobjRelInterface)
                    pobjEnd1.ExpandedPathDefs.Remove("+" & pobjRelInterface.DefUID)
                End If
                If Not pobjRelInterface.GetEnd2() Is Nothing Then
                    Dim pobjEnd2 As IObject = pobjRelInterface.GetEnd2()
                    pobjEnd2.GetEnd2Relationships().Remove(pobjRelInterface)
                    pobjEnd2.ExpandedPathDefs.Remove("-" & pobjRelInterface.DefUID)
                End If
            Else
                'when being used as a wrapper by the server e.g. Document with Dwg interface the above will not be true
                Do While Me.GetEnd1Relationships.Count > 0
                    ' Each pass invalidates the first remaining relationship. The loop shrinks the
                    ' collection only because a relationship's InValidate removes it from its
                    ' ends' End 1 and End 2 collections.
                    Me.GetEnd1Relationships.Item(0).IObject.InValidate()
                Loop
                Do While Me.GetEnd2Relationships.Count > 0
                    Me.GetEnd2Relationships.Item(0).IObject.InValidate()
                Loop
            End If

            'DO NOT ever remove the IObject interface from the interfaces collection as 
            'this is the foundation of the object.
            Dim pstrInterfacesToRemove As New System.Collections.Specialized.StringCollection
            ' IObject is always kept; every other interface is dropped, so the object holds only
            ' its identity until it is refreshed.
            Dim pobjInterface As SPF.Client.Schema.Model.IInterface
            For Each pobjInterface In Me.Interfaces
                If Not pobjInterface.InterfaceDefinitionUID = "IObject" Then
                    pstrInterfacesToRemove.Add(pobjInterface.InterfaceDefinitionUID)
                End If
            Next

            'Remove the other interfaces
            Dim strInterfaceToRemove As String
            ' The UIDs were collected first so that Interfaces is not modified while it is being
            ' enumerated.
            For Each strInterfaceToRemove In pstrInterfacesToRemove
                Me.Interfaces.Remove(strInterfaceToRemove)
            Next

        End Sub

        ''' <summary>
        ''' Raises the property value changed event
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Friend Sub OnPropertyValueChange(ByVal e As SPF.Client.Schema.Model.PropertyValueEventArgs)
            ' PropertyValueChange carries the full event arguments, while AttributeValueChanged
            ' carries only the changed property.
            RaiseEvent PropertyValueChange(Me, e)

            'The UserControls only have to subscribe to the AttributeValueChanged event on the
            'node object and this will be passed through all the way up..
            RaiseEvent AttributeValueChanged(e.Property)

        End Sub

        Protected Friend Sub OnPropertyReadOnlyChange(ByVal e As SPF.Client.Schema.Model.PropertyEventArgs)
            RaiseEvent AttributeReadOnlyChanged(e.Property)
        End Sub

        Protected Friend Sub OnPropertyBackColorChange(ByVal e As SPF.Client.Schema.Model.PropertyEventArgs)
            RaiseEvent AttributeBackColorChanged(e.Property)
        End Sub

        Public Function GetClassDefinition() As IClassDef
            Dim pobjClassDef As IClassDef
            pobjClassDef = Me.GetClass.SPFSession.ClientSchema.Item(Me.ClassDefinitionUID)
            Return pobjClassDef
        End Function

        Public Function GetClassDefinition(ByVal pobjContainer As SPF.Client.Schema.Collection.IObjectDictionary) As IClassDef
            Return Me.GetClass.SPFSession.ClientSchema.Item(Me.ClassDefinitionUID, pobjContainer)
        End Function

        ''' <summary>
        ''' Checks if the relationship and method data has been cached and sets the object as out of date
        ''' and deletes all cached data
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub HasCachedRHMThenSetOutOfDate()
            ' Only a non-empty method cache triggers this. The relation cache is dropped together
            ' with it.
            If Not Me.mobjSPFMethodsForRole Is Nothing AndAlso Me.mobjSPFMethodsForRole.Count > 0 Then
                'It has cached Methods so set the object out of date and delete the cached data.
                Me.IsOutOfDate = True
                Me.mobjSPFMethodsForRole = Nothing
                Me.mobjEdgeDefsForRole = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Asks the server for the user's access to each interface of the collection whose access is not yet known.
        ''' </summary>
        ''' <param name="pcolInterfaces">The interfaces to check the access of</param>
        ''' <param name="pstrConfig">The configuration the access applies to</param>
        ''' <remarks>
        ''' This will call the server
        ''' </remarks>
        Public Sub GetInterfaceAccessInfo(ByVal pcolInterfaces As Model.InterfaceDictionary, ByVal pstrConfig As String)

            'We need to ask the server for the user's access
            Dim pobjRequest As New ServerRequest(Me.SPFSession, "GetInterfaceDefAccess")
            Dim pnodInterfaces As XmlElement = pobjRequest.Request.CreateElement("Interfaces")
            ' Only interfaces whose access is still unknown are sent, and when there are none no
            ' request is made. The reply's Interfaces element is stored against the configuration.
            For Each objI As Model.IInterface In pcolInterfaces
                If Me.SPFSession.GetUsersAccessToInterfaceDef(objI.InterfaceDefinitionUID, pstrConfig) = SPFSession.InterfaceAccessLevel.UnKnown Then
                    pnodInterfaces.AppendChild(pobjRequest.Request.CreateElement(objI.InterfaceDefinitionUID))
                End If
            Next

            If pnodInterfaces.ChildNodes.Count > 0 Then
                pobjRequest.AddQueryElement(pnodInterfaces)
                pobjRequest.Execute()

                Me.SPFSession.AddInterfaceAccessLevels(CType(pobjRequest.Response.SelectSingleNode("Reply/Interfaces"), XmlElement), pstrConfig)
            End If

        End Sub


#Region "Dealing with relationships"

        ''' <summary>
        ''' Removes any cached relationship data which depends on termination relationship.
        ''' </summary>
        ''' <param name="pobjRelDetail"></param>
        ''' <remarks></remarks>
        Public Sub RemoveEdgesUsingTerminatedRel(pobjRelDetail As Model.RelSignatureDetail)
            ' A missing detail is rejected with an ArgumentException before any collection is
            ' read.
            If pobjRelDetail Is Nothing Then
                Throw New ArgumentException("pstrRelUID")
            End If
            Dim pcolTerminatedEdgeComponents As List(Of IObject) = New List(Of IObject)

            'End1
            For Each pobjEnd1Rel As IObject In Me.GetEnd1Relationships()
                ' Edge relationships are recognised by a definition UID starting with "EDG_",
                ' compared without regard to case. The End 1 and End 2 collections are both
                ' scanned into one candidate list.
                Dim pstrRelDefUID As String = CType(pobjEnd1Rel.Interfaces("IRel"), IRel).DefUID
                If pstrRelDefUID.StartsWith("EDG_", StringComparison.InvariantCultureIgnoreCase) Then
                    pcolTerminatedEdgeComponents.Add(pobjEnd1Rel)
                End If
            Next

            'End2
            For Each pobjEnd1Rel As IObject In Me.GetEnd2Relationships()
                Dim pstrRelDefUID As String = CType(pobjEnd1Rel.Interfaces("IRel"), IRel).DefUID
                If pstrRelDefUID.StartsWith("EDG_", StringComparison.InvariantCultureIgnoreCase) Then
                    pcolTerminatedEdgeComponents.Add(pobjEnd1Rel)
                End If
            Next


            ' The edge check runs only when at least one "EDG_" relationship is cached on this
            ' object.
            If Not pcolTerminatedEdgeComponents Is Nothing AndAlso pcolTerminatedEdgeComponents.Count > 0 Then
                Me.OnRemoveEdgesUsingTerminatedRel(pcolTerminatedEdgeComponents, pobjRelDetail)
            End If

        End Sub

        ''' <summary>
        ''' Keeps only those dynamic edge relationships whose edge definition ends in the terminated
        ''' relationship's definition and whose path, traced from this object, actually reaches it.
        ''' The edges that qualify are then removed from both end objects' relationship collections.
        ''' </summary>
        Private Sub OnRemoveEdgesUsingTerminatedRel(ByVal pcolDynRels As IEnumerable(Of IObject),
                                                    pobjRelDetail As Model.RelSignatureDetail)
            Dim pcolRels As List(Of IRel) = New List(Of IRel)
            Dim pcolRelCollection As SPF.Client.Schema.Collection.IRelDictionary = Nothing

            Dim blnIsUID2 As Boolean

            For Each pobjRelObject As IObject In pcolDynRels

                ' For each candidate, blnIsUID2 is True when this object is End 2 of the edge
                ' relationship. The edge path is then walked backwards, from the UID2 side.
                Dim pobjRel As IRel = pobjRelObject.Interfaces("IRel")

                'Need to check that the current object is the effectivly the end of the
                'edge and that the next node on the edge (to be excepted) is really 
                'the object that has been terminated.

                blnIsUID2 = False

                'Get rel path
                If pobjRel.UID2 = Me.UID Then
                    'It is important to note that the UID1 to UID2 value is on the
                    'relation when we get the relation from the server. However when
                    'we manually create the related data, we need to find the really
                    'rel definition to find out what relation defn it might be.
                    blnIsUID2 = True
                End If

                Dim strRelUID As String = pobjRel.DefUID

                ' The edge definition is taken from the client schema container when present.
                ' Otherwise it is fetched by UID and added to that container, so later lookups
                ' find it locally. If nothing comes back, the relationship is skipped.
                Dim pobjRelDef As IObject = Nothing
                'Need to get the definition information
                If Me.SPFSession.ClientSchema.Container.Contains(strRelUID) Then
                    pobjRelDef = Me.SPFSession.ClientSchema.Container.Item(strRelUID)
                Else
                    'Get from the server
                    Dim pcolDefns As SPF.Client.Schema.Collection.IObjectDictionary _
                        = Me.SPFSession.GetObjectsByUID(strRelUID)
                    If pcolDefns.Count > 0 Then
                        pobjRelDef = pcolDefns.Item(0)
                        'to add to the master collection
                        Me.SPFSession.ClientSchema.Container.Add(pobjRelDef)
                    End If
                End If

                If Not pobjRelDef Is Nothing Then
                    Dim pobjEdgeDef As IEdgeDef = pobjRelDef.Interfaces("IEdgeDef")
                    Dim pstrPathDef As String = pobjEdgeDef.PathDefn

                    'Conver the edge def to an array
                    Dim parrParts As String() = pstrPathDef.Split(CType(",", Char))
                    ' Split on a comma always returns at least one element, so both branches pick
                    ' the last segment. Example: "+RelA,-RelB" gives "-RelB", which becomes "RelB"
                    ' once the sign is stripped.
                    Dim pstrLastRelDefInPath As String = Nothing

                    If parrParts.Length = 1 Then
                        pstrLastRelDefInPath = parrParts(0)
                    Else
                        'This is the last name in the path which is the rel def uid.
                        pstrLastRelDefInPath = parrParts(parrParts.Length - 1)
                    End If

                    'Get rid of the first character for now, as I do not need to know the expansion direction
                    If pstrLastRelDefInPath.StartsWith("+") OrElse pstrLastRelDefInPath.StartsWith("-") Then
                        pstrLastRelDefInPath = pstrLastRelDefInPath.Substring(1)
                    End If

                    'Check if it matches the relation we are interested in
                    If pobjRelDetail.DefUID.Equals(pstrLastRelDefInPath, StringComparison.InvariantCultureIgnoreCase) Then
                        'Worth looking at the elements in the path and following through along the edge defintion

                        Dim pobjLastChildObject As IObject = Nothing
                        ' This point is reached only when the last path segment equals the
                        ' terminated definition, compared without regard to case. The walk
                        ' direction is UID2To1 when this object is End 2 of the edge, and UID1To2
                        ' otherwise.
                        Dim pobjOverallExpandRelDir As SPF.Client.Schema.Collection.ExpandRelationDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2

                        If blnIsUID2 = False Then
                            pobjOverallExpandRelDir = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2
                        Else
                            pobjOverallExpandRelDir = SPF.Client.Schema.Collection.ExpandRelationDirection.UID2To1
                        End If
                        ' The walk's target is always the edge relationship's End 2 object,
                        ' whichever end this object is.
                        pobjLastChildObject = pobjRel.GetEnd2()

                        Dim pblnRelIsEdge As Boolean = Me.IsTerminatedRelAnEdgeComponent(pobjLastChildObject.UID, pobjRelDetail, pobjEdgeDef, pobjOverallExpandRelDir)

                        If pblnRelIsEdge = True Then
                            pcolRels.Add(pobjRel)
                        End If

                    End If

                End If

            Next

            'Delete the relationship from all collections if the list is populated

            If Not pcolRels Is Nothing AndAlso pcolRels.Count > 0 Then
                'Need to delete them from the respective collections that they 
                'belong to.
                For Each pobjRel As IRel In pcolRels

                    ' Removal runs only after every candidate has been checked, so the walks above
                    ' read the relationship collections unchanged. An end that does not resolve,
                    ' or that no longer holds the relationship, is skipped.
                    Dim pobjEnd1 As IObject = pobjRel.GetEnd1()
                    If Not pobjEnd1 Is Nothing Then
                        If pobjEnd1.GetEnd1Relationships.Contains(pobjRel) Then
                            pobjEnd1.GetEnd1Relationships.Remove(pobjRel)
                        End If
                    End If

                    Dim pobjEnd2 As IObject = pobjRel.GetEnd2()
                    If Not pobjEnd2 Is Nothing Then
                        If pobjEnd2.GetEnd2Relationships.Contains(pobjRel) Then
                            pobjEnd2.GetEnd2Relationships.Remove(pobjRel)
                        End If
                    End If

                Next
            End If

        End Sub

        Private Function IsTerminatedRelAnEdgeComponent(ByVal pstrTargetObjectUID As String,
                                                        pobjRelDetail As Model.RelSignatureDetail,
                                                        pobjEdgeDef As IEdgeDef,
                                                        ByVal pobjExpandDirection As Collection.ExpandRelationDirection) As Boolean

            Dim strPathDef As String = pobjEdgeDef.PathDefn
            Dim parrSegments As String() = strPathDef.Split(CType(",", Char))

            Dim pblnFoundMatchingRel As Boolean = False

            Me.OnIsTerminatedRelAnEdgeComponent(Me,
                                                pstrTargetObjectUID,
                                                pobjRelDetail,
                                                parrSegments,
                                                0,
                                                pobjExpandDirection,
                                                pblnFoundMatchingRel)

            Return pblnFoundMatchingRel

        End Function

        ''' <summary>
        ''' Walks the edge definition path one segment per call, starting from pobjStartingObject.
        ''' It sets rblnEdgeComponentRelMatched to True and unwinds as soon as a match is found,
        ''' either a cached relationship or the final hop to the target that equals pobjRelDetail.
        ''' Only relationships already cached on the client are read, so the walk never asks for
        ''' more data.
        ''' </summary>
        Private Sub OnIsTerminatedRelAnEdgeComponent(ByVal pobjStartingObject As IObject,
                                                     pstrTargetObjectUID As String,
                                                     pobjRelDetail As Model.RelSignatureDetail,
                                                     parrEdgePathSegments As String(),
                                                     pintEdgePathPointer As Integer,
                                                     pobjOverallExpansionDirection As Collection.ExpandRelationDirection,
                                                     ByRef rblnEdgeComponentRelMatched As Boolean)

            ' The pointer has passed the last segment, so this branch of the walk ends without a
            ' match and the flag is left as it was.
            If parrEdgePathSegments.Length <= pintEdgePathPointer Then

                'Have effectivly reaches the end of the path
                Return
            End If

            Dim pstrRelDefUID As String = Nothing

            ' When the walk starts from the UID2 side, the path is read from its end backwards.
            ' For path "+RelA,-RelB,+RelC", pointer values 0, 1 and 2 read "+RelC", "-RelB" and
            ' "+RelA".
            If pobjOverallExpansionDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2 Then
                pstrRelDefUID = parrEdgePathSegments(pintEdgePathPointer)
            Else
                pstrRelDefUID = parrEdgePathSegments(parrEdgePathSegments.Length - 1 - pintEdgePathPointer)
            End If

            ' A leading "-" means the segment is followed from End 2 to End 1. A "+" or no sign
            ' means End 1 to End 2. The sign is read before it is stripped.
            Dim pobjExpandDirection As SPF.Client.Schema.Collection.ExpandRelationDirection _
                            = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2

            'This is irrespective of how the path was written in original definition
            'so potentially the actual def would be UID1To2 or UID2To1
            If pstrRelDefUID.StartsWith("-") Then
                pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID2To1
            Else
                pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2
            End If

            If pstrRelDefUID.StartsWith("+") OrElse pstrRelDefUID.StartsWith("-") Then
                pstrRelDefUID = pstrRelDefUID.Substring(1)
            End If

            ' Reading the path backwards also reverses each hop, so the segment's own direction is
            ' flipped. For example, "-RelB" read during a UID2To1 walk is followed UID1To2, and
            ' "+RelC" is followed UID2To1.
            If pobjOverallExpansionDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID2To1 Then
                'Then we need to flip the def direction
                If pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2 Then
                    pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID2To1
                ElseIf pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID2To1 Then
                    pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2
                End If
            End If

            'Check if we have hit the last segment in the edge def path
            If parrEdgePathSegments.Length - 1 = pintEdgePathPointer Then
                'Potentially we have reached another point on the path
                'if this is the case we then check if the target and rel def uid are the same as the rel detail
                Dim pstrIUpdateUID1 As String = Nothing
                Dim pstrIUpdateUID2 As String = Nothing
                ' On the last segment, the hop from the current object to the target is compared
                ' directly with the terminated relationship, because that relationship may already
                ' be missing from the cached collections. UID1 and UID2 are assigned by direction.
                ' Following UID1To2, the current object is End 1 and the target is End 2;
                ' otherwise the roles swap.
                If pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2 Then
                    pstrIUpdateUID1 = pobjStartingObject.UID
                    pstrIUpdateUID2 = pstrTargetObjectUID
                Else
                    pstrIUpdateUID1 = pstrTargetObjectUID
                    pstrIUpdateUID2 = pobjStartingObject.UID
                End If

                'Compare this detail with what has been supplied in the model
                If pobjRelDetail.DefUID = pstrRelDefUID AndAlso
                    pobjRelDetail.UID1 = pstrIUpdateUID1 AndAlso
                    pobjRelDetail.UID2 = pstrIUpdateUID2 Then
                    rblnEdgeComponentRelMatched = True
                    Return
                End If

            End If

            Dim pcolRelCollection As Schema.Collection.IRelDictionary = Nothing

            If pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2 Then

                ' Only cached relationships are read here (ExpandRelationSource.Client). A segment
                ' with no cached relationships ends this branch.
                pcolRelCollection = pobjStartingObject.GetEnd1Relationships.GetRels(pstrRelDefUID, Schema.Collection.ExpandRelationSource.Client)

            Else

                pcolRelCollection = pobjStartingObject.GetEnd2Relationships.GetRels(pstrRelDefUID, Schema.Collection.ExpandRelationSource.Client)

            End If

            If Not pcolRelCollection Is Nothing AndAlso pcolRelCollection.Count > 0 Then

                For Each pobjRelObject As IObject In pcolRelCollection

                    ' A cached relationship matches only if its own UID, its definition UID and
                    ' both end UIDs all equal the detail. A relationship with the same ends but a
                    ' different UID does not count, and the walk continues past it to its far end.
                    Dim pobjRel As IRel = pobjRelObject.Interfaces("IRel")

                    'The 2 objects UID must match and the def of the relation.
                    If pobjRel.IObject.UID = pobjRelDetail.UID AndAlso
                        pobjRel.DefUID = pobjRelDetail.DefUID AndAlso
                        pobjRel.UID1 = pobjRelDetail.UID1 AndAlso
                            pobjRel.UID2 = pobjRelDetail.UID2 Then
                        rblnEdgeComponentRelMatched = True
                        Return
                    End If

                    ' The next object is the far end for this hop's direction: End 2 when
                    ' following UID1To2, End 1 otherwise. The walk continues from it at the next
                    ' segment.
                    Dim pobjRelatedObject As IObject = Nothing

                    If pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2 Then
                        pobjRelatedObject = pobjRel.GetEnd2
                    Else
                        pobjRelatedObject = pobjRel.GetEnd1
                    End If

                    'Now need to recerse this to get to the next point on the chain
                    Me.OnIsTerminatedRelAnEdgeComponent(pobjRelatedObject,
                                                        pstrTargetObjectUID,
                                                        pobjRelDetail,
                                                        parrEdgePathSegments,
                                                        pintEdgePathPointer + 1,
                                                        pobjOverallExpansionDirection,
                                                        rblnEdgeComponentRelMatched)
                    ' The loop stops at the first branch that reports a match, so the remaining
                    ' relationships at this level are not walked.
                    If rblnEdgeComponentRelMatched Then
                        Return
                    End If

                Next

            End If

        End Sub

#End Region


#Region "Relationship Expansion Methods"

        Public Function GetRelatedSmartComponents(ByVal pstrEdgeDefUID As String) As SmartComponentModel.ISmartComponentCollection Implements SmartComponentModel.ISmartComponent.GetRelatedSmartComponents
            Return GetRelatedSmartComponents(pstrEdgeDefUID, False)
        End Function

        ''' <summary>
        ''' Returning a smartcomponent collection avoids casting from iobject will IObjectDictionary to the supplied expand relationship.
        ''' </summary>
        ''' <param name="pstrEdgeDefUID"></param>
        ''' <param name="pblnCacheOnly">Default value is false</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetRelatedSmartComponents(ByVal pstrEdgeDefUID As String, pblnCacheOnly As Boolean) As SmartComponentModel.ISmartComponentCollection Implements SmartComponentModel.ISmartComponent.GetRelatedSmartComponents

            Dim pcolObjects As Collection.ObjectDictionary = Nothing
            'Default value for when looking at getting the data from the server
            Dim pobjExpandDir As Collection.ExpandRelationSource = Collection.ExpandRelationSource.Auto
            If pblnCacheOnly = True Then
                pobjExpandDir = Collection.ExpandRelationSource.Client
            End If

            ' "+RelDef" lists the End 2 objects of this object's End 1 relationships. "-RelDef"
            ' lists the End 1 objects of its End 2 relationships. With pblnCacheOnly the source is
            ' Client; otherwise it is Auto.
            If pstrEdgeDefUID.StartsWith("+") Then
                Dim pstrRelName As String = pstrEdgeDefUID.Substring(1)
                Dim pcolRels As Collection.IRelDictionary = Me.GetEnd1Relationships.GetRels(pstrRelName, pobjExpandDir)
                If pcolRels.Count > 0 Then
                    pcolObjects = New Collection.ObjectDictionary(Me.SPFSession)
                    For Each pobjRel As IObject In pcolRels
                        pcolObjects.Add(CType(pobjRel.Interfaces("IRel"), IRel).GetEnd2())
                    Next
                End If

            ElseIf pstrEdgeDefUID.StartsWith("-") Then
                Dim pstrRelName As String = pstrEdgeDefUID.Substring(1)
                Dim pcolRels As Collection.IRelDictionary = Me.GetEnd2Relationships.GetRels(pstrRelName, pobjExpandDir)
                If pcolRels.Count > 0 Then
                    pcolObjects = New Collection.ObjectDictionary(Me.SPFSession)
                    For Each pobjRel As IObject In pcolRels
                        pcolObjects.Add(CType(pobjRel.Interfaces("IRel"), IRel).GetEnd1())
                    Next
                End If

            ElseIf pstrEdgeDefUID.ToUpper.StartsWith("END1") Then

                ' "END1" and "END2" (in any case) return the matching end of this object when it
                ' is itself a relationship. For any other object the result is an empty
                ' dictionary.
                pcolObjects = New Collection.ObjectDictionary(Me.SPFSession)
                'Need to add this in here because this is the actual instance we are getting the edgedef relative to for other related components
                If Me.Interfaces.Contains("IRel") Then
                    pcolObjects.Add(CType(Me.Interfaces("IRel"), IRel).GetEnd1())
                End If

            ElseIf pstrEdgeDefUID.ToUpper.StartsWith("END2") Then

                pcolObjects = New Collection.ObjectDictionary(Me.SPFSession)
                'Need to add this in here because this is the actual instance we are getting the edgedef relative to for other related components
                If Me.Interfaces.Contains("IRel") Then
                    pcolObjects.Add(CType(Me.Interfaces("IRel"), IRel).GetEnd2())
                End If

            Else
                'This branch is for rel defs only.

                'GetRels works irrespective of the arrow direction!!
                'However in reality we are always in the position to follow UID1To2 or READ
                pcolObjects = New Collection.ObjectDictionary(Me.SPFSession)
                ' A UID without a sign is treated as a definition followed only from End 1 to End
                ' 2. The dictionary always exists at this point, so the test below is effectively
                ' on Count. The cached edge path is walked manually only when no relationship
                ' matched.
                For Each pobjRelObject As IObject In Me.GetEnd1Relationships.GetRels(pstrEdgeDefUID, pobjExpandDir)
                    pcolObjects.Add(CType(pobjRelObject.Interfaces("IRel"), IRel).GetEnd2())
                Next

                'Check if we have manged this at all
                If pcolObjects Is Nothing OrElse pcolObjects.Count = 0 Then

                    'This is a work around for when objects in the tree View are not expanded in order due to merging and the
                    'relationships are not updated when restructureing is completing during a merge operation.
                    'Try to expand the edgedef from the start point using the pathdef.
                    Dim pcolObjs As Collection.IObjectDictionary = Me.ManuallyExpandEdgeDef(pstrEdgeDefUID)
                    If Not pcolObjs Is Nothing AndAlso pcolObjs.Count > 0 Then
                        pcolObjects.AddRange(pcolObjs)
                    End If

                End If
            End If


            ' Callers always receive a dictionary. It is empty when nothing was found, including
            ' the "+" and "-" cases where no relationship matched.
            If pcolObjects Is Nothing Then
                pcolObjects = New Collection.ObjectDictionary(Me.SPFSession)
            End If

            Return pcolObjects
        End Function

        ''' <summary>
        ''' This method will manually expand the edgedef path segment by segment.
        ''' It manages relationships that might not yet be defined on the client side object.
        ''' </summary>
        ''' <param name="pstrEdgeDefUID"></param>
        ''' <remarks>
        ''' This is to deal with relationships not being updated following a clone merge with graft when the original relationship is terminated.
        ''' </remarks>
        Private Function ManuallyExpandEdgeDef(ByVal pstrEdgeDefUID As String) As SPF.Client.Schema.Collection.IObjectDictionary
            Dim pcolObjects As SPF.Client.Schema.Collection.IObjectDictionary = New SPF.Client.Schema.Collection.ObjectDictionary(Me.SPFSession)
            If String.IsNullOrEmpty(pstrEdgeDefUID) Then
                Throw New ArgumentException(pstrEdgeDefUID)
            End If
            ' Only UIDs starting with "EDG_" are walked, and this check is case-sensitive, unlike
            ' the one in RemoveEdgesUsingTerminatedRel. Any other UID returns an empty dictionary,
            ' and an empty UID throws before this point.
            If pstrEdgeDefUID.StartsWith("EDG_") = False Then
                Return pcolObjects
            End If

            Dim pobjEdgeDefObject As IObject = Nothing
            ' The lookup order is the same as for terminated edges: client schema container first,
            ' then a fetch by UID whose result is added to that container.
            If Me.SPFSession.ClientSchema.Container.Contains(pstrEdgeDefUID) = True Then
                pobjEdgeDefObject = Me.SPFSession.ClientSchema.Container.Item(pstrEdgeDefUID)
            Else
                Dim pcolDefns As Collection.IObjectDictionary = Me.SPFSession.GetObjectsByUID(pstrEdgeDefUID)
                If pcolDefns.Count > 0 Then
                    pobjEdgeDefObject = pcolDefns.Item(0)
                    'to add to the master collection
                    Me.SPFSession.ClientSchema.Container.Add(pobjEdgeDefObject)
                End If
            End If

            If Not pobjEdgeDefObject Is Nothing Then
                Dim pobjEdgeDef As IEdgeDef = pobjEdgeDefObject.Interfaces("IEdgeDef")
                Dim pstrPathDef As String = pobjEdgeDef.PathDefn

                'Conver the edge def to an array
                Dim parrParts As String() = pstrPathDef.Split(CType(",", Char))
                ' Example: path "+RelA,-RelB" follows RelA from this object's End 1 collection to
                ' each End 2 object. It then follows RelB from each of those objects' End 2
                ' collections to their End 1 objects, and those End 1 objects are the results.
                Me.OnManuallyExpandEdgeDef(Me, parrParts, 0, pcolObjects)

            End If

            Return pcolObjects

        End Function

        ''' <summary>
        ''' Called recursivly from ManuallyExpandEdgeDef for each segment of the edgedef path.
        ''' </summary>
        ''' <param name="pobjStartingObject"></param>
        ''' <param name="parrEdgePathSegments"></param>
        ''' <param name="pintEdgeDefSegmentPointer"></param>
        ''' <param name="rcolResults"></param>
        ''' <remarks></remarks>
        Private Sub OnManuallyExpandEdgeDef(ByVal pobjStartingObject As IObject,
                                            parrEdgePathSegments As String(),
                                            pintEdgeDefSegmentPointer As Integer,
                                            ByRef rcolResults As SPF.Client.Schema.Collection.IObjectDictionary)

            ' The pointer equals the segment count only after every segment has been followed, so
            ' only objects reached at full path depth are added. A branch that runs out of cached
            ' relationships earlier adds nothing.
            If pintEdgeDefSegmentPointer = parrEdgePathSegments.Length Then
                'Add the current item as this is the end of the edge def path
                rcolResults.Add(pobjStartingObject)
                Return
            End If

            Dim strRelDefUID As String = Nothing
            strRelDefUID = parrEdgePathSegments(pintEdgeDefSegmentPointer)

            ' An empty segment, such as one left by a trailing or doubled comma, ends this branch
            ' with no result.
            If String.IsNullOrEmpty(strRelDefUID) Then
                Return
            End If

            'Check if we are tracing UID1 to UID2 or the opposite
            Dim pobjExpandDirection As SPF.Client.Schema.Collection.ExpandRelationDirection _
                = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2

            'This is irrespective of how the path was written in original definition
            'so potentially the actual def would be UID1To2 or UID2To1
            If strRelDefUID.StartsWith("-") Then
                pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID2To1
            Else
                pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2
            End If

            If strRelDefUID.StartsWith("+") OrElse strRelDefUID.StartsWith("-") Then
                strRelDefUID = strRelDefUID.Substring(1)
            End If

            'Get the relationships
            Dim pcolRelCollection As Schema.Collection.IRelDictionary = Nothing

            If pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2 Then
                pcolRelCollection = pobjStartingObject.GetEnd1Relationships.GetRels(strRelDefUID, Schema.Collection.ExpandRelationSource.Client)
            Else
                pcolRelCollection = pobjStartingObject.GetEnd2Relationships.GetRels(strRelDefUID, Schema.Collection.ExpandRelationSource.Client)
            End If

            'This one relationship has now been expanded and the results added to the collection
            If Not pcolRelCollection Is Nothing AndAlso pcolRelCollection.Count > 0 Then
                For Each pobjRelObject As IObject In pcolRelCollection

                    Dim pobjRel As IRel = pobjRelObject.Interfaces("IRel")
                    Dim pobjNextEndObject As IObject = Nothing
                    If pobjExpandDirection = SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2 Then
                        pobjNextEndObject = pobjRel.GetEnd2
                    Else
                        pobjNextEndObject = pobjRel.GetEnd1
                    End If

                    OnManuallyExpandEdgeDef(pobjNextEndObject,
                                             parrEdgePathSegments,
                                             pintEdgeDefSegmentPointer + 1,
                                             rcolResults)

                Next
            End If

        End Sub


        ''' <summary>
        ''' Simply calles the ExecuteGraphDef method on the underlying iobject dictionary for this for pblnIncludeRelsInResults=true.
        ''' </summary>
        ''' <param name="pstrGraphDefName"></param>
        ''' <param name="pstrColumnSetName"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Used to call execute graphdef from a non collection sources
        ''' </remarks>
        Public Function ExecuteGraphDef(ByVal pstrGraphDefName As String, ByVal pstrColumnSetName As String) As SPF.Client.Schema.Collection.StructuredObjectCollection
            Return Me.ExecuteGraphDef(pstrGraphDefName, pstrColumnSetName, True)
        End Function

        Public Function ExecuteGraphDef(ByVal pstrGraphDefName As String, ByVal pstrColumnSetName As String, ByVal pblnIncludeRelsInResults As Boolean) As SPF.Client.Schema.Collection.StructuredObjectCollection
            ' This object is wrapped in a one-item dictionary so the dictionary's graph definition
            ' code can run from a single object.
            Dim pcolObject As New Schema.Collection.ObjectDictionary(Me.SPFSession)
            pcolObject.Add(Me.IObject)
            Return pcolObject.ExecuteGraphDef(pstrGraphDefName, pstrColumnSetName, pblnIncludeRelsInResults)
        End Function

        Public Function ExecuteGraphDef(ByVal pstrGraphDefName As String, ByVal pstrColumnSetName As String, ByVal pblnIncludeRelsInResults As Boolean, ByVal pblnDocsByPassShowingVersion As Boolean) As SPF.Client.Schema.Collection.StructuredObjectCollection
            Dim pcolObject As New Schema.Collection.ObjectDictionary(Me.SPFSession)
            pcolObject.Add(Me.IObject)
            Return pcolObject.ExecuteGraphDef(pstrGraphDefName, pstrColumnSetName, pblnIncludeRelsInResults, pblnDocsByPassShowingVersion)
        End Function


        ''' <summary>
        ''' Returns the relationships for which this object is End 1, creating the collection when needed.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEnd1Relationships() As Schema.Collection.IRelDictionary

            ' Created on first use and parented to this object, so callers never receive Nothing.
            If Me.mobjEnd1Relations Is Nothing Then
                Me.mobjEnd1Relations = New SPF.Client.Schema.Collection.RelDictionary(Collection.RelDictionaryTypes.End1s, Me.SPFSession)
                Me.mobjEnd1Relations.SetParent(Me)
            End If

            Return Me.mobjEnd1Relations
        End Function

        ''' <summary>
        ''' Returns the relationships for which this object is End 2, creating the collection when needed.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEnd2Relationships() As Schema.Collection.IRelDictionary

            If Me.mobjEnd2Relations Is Nothing Then
                Me.mobjEnd2Relations = New SPF.Client.Schema.Collection.RelDictionary(Collection.RelDictionaryTypes.End2s, Me.SPFSession)
                Me.mobjEnd2Relations.SetParent(Me)
            End If

            Return Me.mobjEnd2Relations

        End Function

        Public Function GetIncludesObjects() As SPF.Client.Schema.Collection.IObjectDictionary
            If Me.mobjIncludesObjects Is Nothing Then
                Me.mobjIncludesObjects = New SPF.Client.Schema.Collection.ObjectDictionary(Me.SPFSession)
            End If
            Return Me.mobjIncludesObjects
        End Function

        ''' <summary>
        ''' Returns the complex objects of the Interface
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetComplexObjects() As SPF.Client.Schema.Collection.IObjectDictionary
            Return Me.GetComplexObjects(Nothing)
        End Function

        ''' <summary>
        ''' pass in container from SPFMethodForRole/SPFRelationship Type for it to add to that container's Master collection
        ''' based on end1.end1Role/end2.end2Role is RelsDef/RelDef
        ''' </summary>
        ''' <param name="pobjContainer"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetComplexObjects(ByVal pobjContainer As SPF.Client.Schema.Collection.IObjectDictionary) As SPF.Client.Schema.Collection.IObjectDictionary

            ' The collection is built once and cached. pobjContainer matters only on the first
            ' call; later calls return the cached set whatever container is passed, until
            ' ResetRelsAndMethodsForRole clears it.
            If Me.mobjComplexObjects Is Nothing Then
                Me.mobjComplexObjects = New SPF.Client.Schema.Collection.ObjectDictionary(Me.SPFSession)

                OnGetComplexObjAddToCollection(pobjContainer, Me.mobjComplexObjects)
            End If

            Return Me.mobjComplexObjects

        End Function

#End Region

        ''' <summary>
        ''' For each includes relationship definition held by the session, finds the object at the
        ''' other end through cached relationships. It adds that object together with this one, then
        ''' recurses from that end object. At most one object per class definition is added, which
        ''' also keeps the recursion from revisiting a class.
        ''' </summary>
        Friend Sub OnGetComplexObjAddToCollection(ByVal pobjContainer As SPF.Client.Schema.Collection.IObjectDictionary, ByVal pobjComplexObjs As SPF.Client.Schema.Collection.IObjectDictionary)

            'In this function find the end1 and end2 objects and then recursivly call this function using each of those end1 and end2 objects. RAR-22970
            Dim pstrPathDef As String = ""
            Dim pobjRelObject As IObject
            Dim pobjRelDef As IRel
            For Each pobjRelObject In Me.SPFSession.IncludesRelDefs

                pobjRelDef = CType(pobjRelObject.Interfaces("IRel"), IRel)
                Dim pobjEndObject As IObject = Nothing

                ' If this object carries the definition's UID1 interface, the first cached End 2
                ' object is used; if it carries UID2 instead, the first End 1 object is used. A
                ' definition matching neither leaves pobjEndObject Nothing, and it is skipped.
                If Me.Interfaces.Contains(pobjRelDef.UID1) Then

                    pstrPathDef = "+" & pobjRelDef.IObject.UID
                    pobjEndObject = Me.GetEnd1Relationships().GetRels(pstrPathDef.Substring(1), SPF.Client.Schema.Collection.ExpandRelationSource.Client).GetEnd2s().Item(0)

                ElseIf Me.Interfaces.Contains(pobjRelDef.UID2) Then
                    pstrPathDef = "-" & pobjRelDef.IObject.UID
                    pobjEndObject = Me.GetEnd2Relationships().GetRels(pstrPathDef.Substring(1), SPF.Client.Schema.Collection.ExpandRelationSource.Client).GetEnd1s().Item(0)

                End If

                If Not pobjEndObject Is Nothing Then
                    ' This object is added only once an end object has been found. An object
                    ' without includes relationships therefore yields an empty collection.
                    If Not pobjComplexObjs.Contains(Me) Then
                        pobjComplexObjs.Add(Me)
                    End If
                    If Not pobjComplexObjs.Contains(pobjEndObject) Then

                        ' An end object is added only when no object of its class definition is in
                        ' the collection yet. Two ends of the same class give one entry.
                        If pobjComplexObjs.Item(SPF.Client.Schema.Collection.QueryTypes.ClassDefinitionUID, pobjEndObject.ClassDefinitionUID) Is Nothing Then
                            pobjComplexObjs.Add(pobjEndObject)

                            'Recusively try and find the rel end1 and end2 objects of pobjEndObject
                            pobjEndObject.OnGetComplexObjAddToCollection(pobjContainer, pobjComplexObjs)
                        End If
                    End If
                End If

            Next
        End Sub

        ''' <summary>
        ''' Not to be used, the context of the object is needed.
        ''' </summary>
        ''' <remarks></remarks>
        Public Function GetMethods() As SPF.Client.Schema.Model.SPFMethodForRoleCollection
            ' Always throws. Callers must pass a query context through one of the other overloads.
            Throw New System.Exception("Now need the context of the object, do not use this method, it is to allow compilation untill I can get hold of the relevant file")
        End Function

        ''' <summary>
        ''' Returns the methods for the non complex object
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetMethods(ByVal pobjQueryContext As SPF.Client.Configuration.SPFConfiguration) As SPF.Client.Schema.Model.SPFMethodForRoleCollection
            Return Me.GetMethods(False, pobjQueryContext)
        End Function

        Public Function GetMethods(ByVal pblnForComplexObject As Boolean, ByVal pobjQueryContext As SPF.Client.Configuration.SPFConfiguration) As SPF.Client.Schema.Model.SPFMethodForRoleCollection
            Return Me.GetMethods(pblnForComplexObject, pobjQueryContext, True)
        End Function

        ''' <summary>
        ''' Get the methods + complex objects methods
        ''' </summary>
        ''' <param name="pblnForComplexObject"></param>
        ''' <param name="pobjQueryContext">If the value is null, the default session configuration is applied
        ''' When specified, the server can pick up the workflow data relative to this configuration.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetMethods(ByVal pblnForComplexObject As Boolean, ByVal pobjQueryContext As SPF.Client.Configuration.SPFConfiguration, ByVal pblnApplyWorkflowFilter As Boolean) As SPF.Client.Schema.Model.SPFMethodForRoleCollection

            'Call the server if this is the first time or when the configuration changes.
            If Me.IsOutOfDate = True Or Me.mobjSPFMethodsForRole Is Nothing _
                OrElse (Me.mobjSPFMethodsForRole.QueryContext Is Nothing And Not pobjQueryContext Is Nothing) _
                OrElse (Not Me.mobjSPFMethodsForRole.QueryContext Is Nothing And pobjQueryContext Is Nothing) _
                OrElse ((Not Me.mobjSPFMethodsForRole.QueryContext Is Nothing And Not pobjQueryContext Is Nothing) AndAlso Not Me.mobjSPFMethodsForRole.QueryContext.ConfigurationDisplay = pobjQueryContext.ConfigurationDisplay) _
                OrElse Not Me.mobjSPFMethodsForRole.CreateContext.ConfigurationDisplay = Me.SPFSession.ConfigurationCreate.ConfigurationDisplay Then

                ' GetMethods rebuilds the cache when any of these hold: the object is out of date;
                ' nothing is cached; the query context changes between Nothing and set; the
                ' context's ConfigurationDisplay differs; or the session's create configuration
                ' differs from the one the cache was built for. Example: a cache built for display
                ' "A" is refetched when "B" is asked for, and asking for "B" again reuses it. The
                ' flag is cleared before the call. The Nothing checks after the call make sure
                ' both caches exist, so callers never receive Nothing.
                Me.mblnIsOutOfDate = False
                Me.SPFSession.GetMethodsAndRelations(Me, pobjQueryContext, pblnApplyWorkflowFilter)

                'If at any time the relationship and Method collection are not populted then ensure that a
                'collection is at least present.
                If Me.mobjSPFMethodsForRole Is Nothing Then
                    Me.mobjSPFMethodsForRole = New Model.SPFMethodForRoleCollection(pobjQueryContext, Me.SPFSession.ConfigurationCreate)
                End If

                If Me.mobjEdgeDefsForRole Is Nothing Then
                    Me.mobjEdgeDefsForRole = New Schema.Model.EdgeDefForRoleCollection(pobjQueryContext)
                End If

            End If

            ' The complex result is a fresh collection merging the non-complex methods of each
            ' includes object. This object's own methods appear only if it is among its includes
            ' objects. Rel objects always return their own cache.
            If pblnForComplexObject = True And Not Me.ClassDefinitionUID = "Rel" Then
                Dim pcolSPFMethodsForRole As SPF.Client.Schema.Model.SPFMethodForRoleCollection
                pcolSPFMethodsForRole = New SPF.Client.Schema.Model.SPFMethodForRoleCollection(pobjQueryContext, Me.SPFSession.ConfigurationCreate)

                Dim colIncludesObj As ArrayList = New ArrayList()
                ' The includes objects are copied into an ArrayList before the loop, and each
                ' entry is read as a DictionaryEntry. The dictionary must therefore enumerate
                ' key/value pairs whose values are IObject.
                colIncludesObj.AddRange(DirectCast(Me.IObject.GetIncludesObjects(), System.Collections.ICollection))
                For Each item As Object In colIncludesObj

                    Dim objEntry As DictionaryEntry = CType(item, DictionaryEntry)
                    Dim pobjIobject As IObject = CType(objEntry.Value, IObject)
                    pcolSPFMethodsForRole.AddRange(pobjIobject.GetMethods(False, pobjQueryContext))

                Next

                Return pcolSPFMethodsForRole

            Else

                Return Me.mobjSPFMethodsForRole

            End If

        End Function


        ''' <summary>
        ''' Calls the server to get the default method, edge defs and graph defs of the object and of its complex objects.
        ''' </summary>
        ''' <param name="pobjQueryConfig"></param>
        ''' <remarks></remarks>
        Public Sub GetDefaults(ByVal pobjQueryConfig As SPF.Client.Configuration.SPFConfiguration)
            'Set the Query Context
            Me.SPFSession.ConfigurationQuery = pobjQueryConfig

            ' The session's query configuration is replaced as a side effect of this call. The
            ' request asks for defaults with LookAhead and ApplyWFFilter both set to FALSE.
            Dim pobjRequest As New ServerRequest(Me.SPFSession, "GetObjAndDefaultsByOBID")

            pobjRequest.AddQueryElement(Me.GetObjectNode)
            pobjRequest.AddQueryElement("LookAhead", "FALSE")
            pobjRequest.AddQueryElement("ApplyWFFilter", "FALSE")
            pobjRequest.Execute()


            If Not pobjRequest.Response.SelectSingleNode("Reply/Defaults") Is Nothing Then

                Dim objDefin As System.Collections.IEnumerator = pobjRequest.Response.SelectSingleNode("Reply/Defaults").ChildNodes.GetEnumerator()

                ' The defaults can apply to any of the complex objects
                Dim pcolSubComplexObject As Schema.Collection.IObjectDictionary
                pcolSubComplexObject = GetComplexObjects()

                ' With no complex objects, only this object can receive defaults.
                If pcolSubComplexObject.Count = 0 Then
                    pcolSubComplexObject = New Schema.Collection.ObjectDictionary(Me.SPFSession)
                    pcolSubComplexObject.Add(Me)
                End If

                Dim pnodDefaults As XmlNode

                Do While objDefin.MoveNext()
                    pnodDefaults = DirectCast(objDefin.Current, XmlNode)
                    ' Each Defaults child is applied to the complex object whose OBID equals its
                    ' "obid" attribute. Children without that attribute, or without a matching
                    ' object, are ignored.
                    If Not pnodDefaults.Attributes("obid") Is Nothing Then
                        Dim pobjIObject As IObject = pcolSubComplexObject.Item(pnodDefaults.Attributes("obid").Value)

                        If Not pobjIObject Is Nothing Then

                            Dim pobjComplexEnum As System.Collections.IEnumerator = pnodDefaults.ChildNodes.GetEnumerator()
                            Dim pnodItem As XmlNode
                            Do While pobjComplexEnum.MoveNext()

                                pnodItem = DirectCast(pobjComplexEnum.Current, XmlNode)
                                ' Each item needs Method, Edges and Graphs elements. An empty
                                ' Method element clears the default method. When a child holds
                                ' several items, the last one wins.
                                If Not pnodItem.SelectSingleNode("Method").FirstChild Is Nothing Then
                                    pobjIObject.mobjDefaultMethod = New Model.SPFMethodForRole(CType(Me.SPFSession.InstantiateObject(CType(pnodItem.SelectSingleNode("Method").FirstChild, XmlElement), False).Interfaces("ISPFMethod"), ISPFMethod), pobjIObject)
                                Else
                                    pobjIObject.mobjDefaultMethod = Nothing
                                End If

                                pobjIObject.mobjDefaultEdgeDefs = Me.SPFSession.InstantiateObjects(pnodItem.SelectSingleNode("Edges").ChildNodes)
                                pobjIObject.mobjDefaultGraphDefs = Me.SPFSession.InstantiateObjects(pnodItem.SelectSingleNode("Graphs").ChildNodes)

                            Loop

                        End If
                    End If


                Loop


            End If

        End Sub

        ''' <summary>
        ''' Returns the model information used to execute the relationships
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetRelations(ByVal pobjQueryContext As SPF.Client.Configuration.SPFConfiguration) As SPF.Client.Schema.Model.EdgeDefForRoleCollection
            Return Me.GetRelations(False, pobjQueryContext)
        End Function

        Public Function GetRelations(ByVal pblnForComplexObject As Boolean, ByVal pobjQueryContext As SPF.Client.Configuration.SPFConfiguration) As SPF.Client.Schema.Model.EdgeDefForRoleCollection
            Return Me.GetRelations(pblnForComplexObject, pobjQueryContext, True)
        End Function

        Public Function GetRelations(ByVal pblnForComplexObject As Boolean, ByVal pobjQueryContext As SPF.Client.Configuration.SPFConfiguration, ByVal pblnApplyWorkflowFilter As Boolean) As SPF.Client.Schema.Model.EdgeDefForRoleCollection

            ' Unlike GetMethods, this cache is rebuilt only when the object is out of date or
            ' nothing is cached. A change of query context alone does not refetch.
            If Me.IsOutOfDate = True Or Me.mobjEdgeDefsForRole Is Nothing Then
                Me.mblnIsOutOfDate = False
                Me.SPFSession.GetMethodsAndRelations(Me, pobjQueryContext, pblnApplyWorkflowFilter)

                'If at any time the relationship and Method collection are not populted then ensure that a
                'collection is at least present.
                If Me.mobjSPFMethodsForRole Is Nothing Then
                    Me.mobjSPFMethodsForRole = New Model.SPFMethodForRoleCollection(pobjQueryContext, Me.SPFSession.ConfigurationCreate)
                End If

                If Me.mobjEdgeDefsForRole Is Nothing Then
                    Me.mobjEdgeDefsForRole = New Model.EdgeDefForRoleCollection(pobjQueryContext)
                End If

            End If

            If pblnForComplexObject = True Then

                'Need to return the complex relationship information also
                Dim objEdgeDefForRoleCollection As New Model.EdgeDefForRoleCollection(pobjQueryContext)
                ' The complex result starts with this object's own edge definitions and its
                ' lookahead time.
                objEdgeDefForRoleCollection.RelLookaheadTime = Me.mobjEdgeDefsForRole.RelLookaheadTime

                objEdgeDefForRoleCollection.AddRange(Me.SetCascadeNameForComplexObjects(Me.mobjEdgeDefsForRole))

                ' The includes objects are copied into an array, and the loop runs over that copy.
                Dim pobjItems() As IObject = New IObject(Me.IObject.GetIncludesObjects().Count - 1) {}
                Me.IObject.GetIncludesObjects().Values.CopyTo(pobjItems, 0)

                For Each pobjObject As IObject In pobjItems
                    'Need to get the relationships for the complex objects
                    'Need to avoid nesting loop when the complex object is the same as the parent ojbect.. 
                    If pobjObject.OBID <> Me.OBID Then

                        ' Any includes object with this object's OBID is skipped so the call does
                        ' not recurse into itself. Lookahead times add up: 120 ms here plus 80 ms
                        ' from one includes object gives 200 ms.
                        Dim objNewEdgeDefForRoleCollection As Schema.Model.EdgeDefForRoleCollection = pobjObject.GetRelations(False, pobjQueryContext)

                        'RMHFF
                        objEdgeDefForRoleCollection.RelLookaheadTime = objEdgeDefForRoleCollection.RelLookaheadTime.Add(objNewEdgeDefForRoleCollection.RelLookaheadTime)

                        objEdgeDefForRoleCollection.AddRange(Me.SetCascadeNameForComplexObjects(objNewEdgeDefForRoleCollection))
                    End If
                Next

                Return objEdgeDefForRoleCollection

            Else
                Return Me.mobjEdgeDefsForRole
            End If

        End Function


#Region "Path Definitions"

        Public Function IsPathDefExpanded(ByVal value As String) As Boolean
            Return Me.ExpandedPathDefs.Contains(value)
        End Function

        ''' <summary>
        ''' Check to see if a path def from this object has been expanded.
        ''' </summary>
        ''' <param name="pstrRelDef"></param>
        ''' <param name="ptypDirection"></param>
        ''' <returns>Return true if the supplied <paramref name="pstrRelDef"/> rel definition has been expanded from this instance.</returns>
        ''' <remarks></remarks>
        Public Function IsRelDefExpanded(pstrRelDef As String,
                                         ptypDirection As SPF.Client.Schema.Collection.ExpandRelationDirection) As Boolean

            Dim pblnIsRelDefExpanded As Boolean
            ' Expansion entries are keyed by direction: "+RelA" for UID1To2 and "-RelA" for
            ' UID2To1. Any other direction returns False.
            Select Case ptypDirection
                Case SPF.Client.Schema.Collection.ExpandRelationDirection.UID1To2
                    pblnIsRelDefExpanded = Me.ExpandedPathDefs.Contains("+" & pstrRelDef)
                Case SPF.Client.Schema.Collection.ExpandRelationDirection.UID2To1
                    pblnIsRelDefExpanded = Me.ExpandedPathDefs.Contains("-" & pstrRelDef)
            End Select

            Return pblnIsRelDefExpanded
        End Function

#End Region


#Region "Other Business Methods"

        Public Function GetInterfaceByUID(ByVal pstrInterfaceDefinitionUID As String) As Schema.Model.IInterface

            Dim pobjInterface As Schema.Model.IInterface = Nothing

            If Me.Interfaces.Contains(pstrInterfaceDefinitionUID) Then
                pobjInterface = Me.Interfaces.Item(pstrInterfaceDefinitionUID)
            Else
                'The object could be complex for what we are looking for this could be multiple ojbects within a locking container 
                'e.g. the newly created rel return from a component add.
                Dim pcolComplexObjects As SPF.Client.Schema.Collection.IObjectDictionary = Nothing

                'null only on server
                If Not Me.Container Is Nothing Then
                    'This will just pick up the complex objects within this container
                    pcolComplexObjects = Me.GetComplexObjects(Me.Container)
                Else
                    pcolComplexObjects = Me.GetComplexObjects()
                End If

                ' The complex objects come from this object's container when one is set. The first
                ' one carrying the interface wins, and Nothing is returned when none does.
                For Each pobjIObject As IObject In pcolComplexObjects
                    If pobjIObject.Interfaces.Contains(pstrInterfaceDefinitionUID) Then
                        pobjInterface = pobjIObject.Interfaces.Item(pstrInterfaceDefinitionUID)
                        Exit For
                    End If
                Next

            End If

            Return pobjInterface

        End Function

        ''' <summary>
        ''' Gets the value of a related attribute from a condition template 
        ''' </summary>
        ''' <param name="pstrConditionDefn">
        ''' Ths condition definition to be processed
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetRelatedAttribute(ByVal pstrConditionDefn As String) As SmartComponentModel.ISmartAttribute

            Dim pobjAttribute As SmartComponentModel.ISmartAttribute = Nothing
            Dim parrConditionToBeChecked() As String

            ' The condition has the form "RelUID_12->Segment.Property". Text before "->" names the
            ' relationship and its direction; text after is the path. A "->" is required, since
            ' the second part is read unconditionally.
            parrConditionToBeChecked = pstrConditionDefn.Split(New String() {"->"}, StringSplitOptions.None)

            Dim pstrRelAndDirection As String
            Dim pstrRelatedAttr As String

            pstrRelAndDirection = parrConditionToBeChecked(0)
            pstrRelatedAttr = parrConditionToBeChecked(1)

            Dim parrRelatedAttributes() As String
            parrRelatedAttributes = pstrRelatedAttr.Split(CType(".", Char))

            Dim pstrRelUID As String = ""
            Dim pobjEndRelationshipsCol As SPF.Client.Schema.Collection.IRelDictionary = Nothing
            Dim pobjRel As IRel = Nothing
            Dim pstrInterfaceUID As String = String.Empty

            'MUST be just one object available
            Dim pobjObject As IObject = Nothing
            Dim pcolRelatedRel As Schema.Collection.IObjectDictionary
            pobjObject = Me
            ' The relationship UID is the text before the first underscore, so "RelA_12" gives
            ' "RelA". The part must end in "_12" (End 1 relationships) or "_21" (End 2
            ' relationships); with neither suffix no collection is read.
            pstrRelUID = pstrRelAndDirection.Substring(0, pstrRelAndDirection.IndexOf("_"))
            If pstrRelAndDirection.EndsWith("_12") Then
                pobjEndRelationshipsCol = pobjObject.GetEnd1Relationships().GetRels(pstrRelUID, Schema.Collection.ExpandRelationSource.Client)
            ElseIf pstrRelAndDirection.EndsWith("_21") Then
                pobjEndRelationshipsCol = pobjObject.GetEnd2Relationships().GetRels(pstrRelUID, Schema.Collection.ExpandRelationSource.Client)
            End If

            ' When this object has no such relationship, the first complex object carrying the
            ' definition's UID1 interface (for _12) or UID2 interface (for _21) is used instead.
            If pobjEndRelationshipsCol.Count = 0 Then
                'Access any related component, but not going to expand the loop object that put this related component
                pcolRelatedRel = Me.GetComplexObjects()
                If Not pcolRelatedRel Is Nothing AndAlso pcolRelatedRel.Count > 0 Then
                    pobjRel = CType(Me.SPFSession.GetRelationshipDefinition(pstrRelUID).IObject.Interfaces("IRel"), IRel)
                    If pstrRelAndDirection.EndsWith("_12") Then
                        pstrInterfaceUID = pobjRel.UID1
                    ElseIf pstrRelAndDirection.EndsWith("_21") Then
                        pstrInterfaceUID = pobjRel.UID2
                    End If
                    For Each pobjItem As IObject In pcolRelatedRel
                        If pobjItem.Interfaces.Contains(pstrInterfaceUID) Then
                            pobjObject = pobjItem
                            Exit For
                        End If
                    Next

                    If pstrRelAndDirection.EndsWith("_12") Then
                        pobjEndRelationshipsCol = pobjObject.GetEnd1Relationships().GetRels(pstrRelUID, Schema.Collection.ExpandRelationSource.Client)
                    ElseIf pstrRelAndDirection.EndsWith("_21") Then
                        pobjEndRelationshipsCol = pobjObject.GetEnd2Relationships().GetRels(pstrRelUID, Schema.Collection.ExpandRelationSource.Client)
                    End If
                End If
            End If

            ' When still no relationship is found, a FakeProperty named after the last path
            ' segment with an empty value is returned.
            If pobjEndRelationshipsCol.Count = 0 Then
                Dim newProperty = New FakeProperty(parrRelatedAttributes(parrRelatedAttributes.Length - 1), "")
                Return newProperty
            End If

            Dim pcolRelatedObjects As New Collection.ObjectDictionary(Me.SPFSession)
            pcolRelatedObjects.AddRange(pobjEndRelationshipsCol)
            'Always assure that an instance of a related component can be found
            Dim pintCnt As Integer = 0
            ' The path starts from the relationship objects themselves. "RelA_12->END2.Name" reads
            ' Name from the relationships' End 2 objects, while "RelA_12->Name" reads Name from
            ' the first relationship object.
            pobjAttribute = Me.OnPartExpandColumnItemForRels(pobjEndRelationshipsCol(0).IObject, pcolRelatedObjects, Nothing, parrRelatedAttributes, pintCnt, False, "")

            Return pobjAttribute

        End Function

        Private Function OnPartExpandColumnItemForRels(pobjRelatedItem As IObject,
                                                    pobjItems As SPF.Client.Schema.Collection.IObjectDictionary,
                                                    pobjLastRelDef As IRelDef,
                                                    parrPathDefs As String(),
                                                    ByRef pintCnt As Integer,
                                                    pblnLastEnd1 As Boolean,
                                                    pstrLastTargetIDef As String) As SmartComponentModel.ISmartAttribute

            Dim pobjProperty As SmartComponentModel.ISmartAttribute = Nothing
            Dim pobjNewItems As SPF.Client.Schema.Collection.IObjectDictionary = Nothing
            pobjNewItems = New Collection.ObjectDictionary(Me.SPFSession)

            ' Walks parrPathDefs from pintCnt. END1/END2 segments step to relationship ends,
            ' "RelUID_12" or "_21" segments step across relationships, and the last segment is the
            ' property name. pintCnt is ByRef and ends at the last segment consumed. When nothing
            ' is found locally, the property details are requested from the server.
            Dim pstrIDefUID As String = parrPathDefs(pintCnt)
            If parrPathDefs.Length - 1 = pintCnt Then
                Dim pstrPropertyName As String = parrPathDefs(pintCnt)
                Dim pobjObject As IObject
                If pobjLastRelDef Is Nothing Then
                    For Each pobjObject In pobjItems
                        pobjProperty = pobjObject.Attributes.Item(pstrPropertyName)
                        Exit For
                    Next
                Else
                    'Used to append as many items as are returned from the 
                    'icoldetail so they can all be displayed in another smart component!!
                    Dim pblnAppend As Boolean = False
                    If pblnLastEnd1 = True Then
                        ' The result is multi-valued when the relationship allows "*" at the far
                        ' end or more than one item was reached. A RelatedItemsProperty then holds
                        ' all values; otherwise a RelatedItemProperty holds one.
                        If pobjLastRelDef.Max2 = "*" Or pobjItems.Count > 1 Then
                            pblnAppend = True
                        End If
                    Else
                        If pobjLastRelDef.Max1 = "*" Or pobjItems.Count > 1 Then
                            pblnAppend = True
                        End If
                    End If

                    If pobjItems.Count > 0 Then
                        If pblnAppend = False Then

                            'Need to work with the information on the related item!! as it holds the info 
                            'relative to this relationship context.
                            If Not pobjRelatedItem.Attributes.Item(pstrPropertyName).DisplayValue Is Nothing AndAlso pobjRelatedItem.Attributes.Item(pstrPropertyName).DisplayValue.Length > 0 Then
                                ' A single value is taken from the starting related item when it
                                ' has one, and otherwise from the first item reached.
                                pobjProperty = New SPF.Client.Schema.Model.RelatedItemProperty(pstrPropertyName, pstrLastTargetIDef, pblnLastEnd1, pobjLastRelDef.IObject.UID, pobjRelatedItem.Attributes.Item(pstrPropertyName).DisplayValue)
                            Else
                                pobjProperty = New SPF.Client.Schema.Model.RelatedItemProperty(pstrPropertyName, pstrLastTargetIDef, pblnLastEnd1, pobjLastRelDef.IObject.UID, pobjItems.Item(0).Attributes.Item(pstrPropertyName).DisplayValue)
                            End If

                        Else
                            pobjProperty = New SPF.Client.Schema.Model.RelatedItemsProperty(pstrPropertyName, pstrLastTargetIDef, pblnLastEnd1, pobjLastRelDef, pobjRelatedItem, CType(Nothing, SPF.Client.Schema.Collection.IRelDictionary), pobjItems, parrPathDefs)
                        End If

                    Else
                        'Copy this property from the related item
                        If pblnAppend = False Then
                            pobjProperty = New SPF.Client.Schema.Model.RelatedItemProperty(String.Concat(pstrPropertyName, "-Rel"), pstrLastTargetIDef, pblnLastEnd1, pobjRelatedItem, pobjLastRelDef.IObject.UID)
                        Else
                            pobjProperty = New SPF.Client.Schema.Model.RelatedItemsProperty(pstrPropertyName, pstrLastTargetIDef, pblnLastEnd1, pobjLastRelDef, pobjRelatedItem, parrPathDefs)
                        End If
                    End If

                    CType(pobjProperty, SPF.Client.Schema.Model.Property).SetInterface(pobjRelatedItem)
                End If

                'populate new property if it is nothing.
                If pobjProperty Is Nothing Then
                    'need a server call
                    pobjProperty = Me.GetAttributeFromServer(pstrPropertyName, pobjRelatedItem)
                End If

            ElseIf pstrIDefUID.ToUpper.StartsWith("END") Then

                For Each pobjItem As IObject In pobjItems
                    If pobjItem.Interfaces.Contains("IRel") Then
                        ' Any END segment containing "1" takes End 1; every other END segment
                        ' takes End 2. The end flag is inverted for the next step.
                        If pstrIDefUID.Contains("1") Then
                            pobjNewItems.Add(CType(pobjItem.Interfaces("IRel"), IRel).GetEnd1)
                        Else
                            pobjNewItems.Add(CType(pobjItem.Interfaces("IRel"), IRel).GetEnd2)
                        End If
                    End If
                Next

                pintCnt += 1

                pobjProperty = Me.OnPartExpandColumnItemForRels(pobjRelatedItem, pobjNewItems, pobjLastRelDef, parrPathDefs, pintCnt, Not pblnLastEnd1, pstrLastTargetIDef)
            Else

                'Getting the related items!!

                'Need to get the related relationship def
                Dim pstrRelUID As String = pstrIDefUID.Substring(0, pstrIDefUID.IndexOf("_"c))

                Dim pobjLastRel As IRelDef = Me.SPFSession.GetRelationshipDefinition(pstrRelUID)
                Dim pobjRelObjects As SPF.Client.Schema.Collection.IRelDictionary = Nothing
                Dim blnIsEnd1 As Boolean = True
                ' "_12" leaves blnIsEnd1 False and "_21" sets it True. The related role is then
                ' the definition's UID1 or UID2 interface.
                If pstrIDefUID.EndsWith("_12") Then
                    blnIsEnd1 = False
                End If

                'Get the related role for this to display in the next SMC
                Dim pstrRelatedRole As String = ""
                If Not pobjLastRel Is Nothing Then
                    If blnIsEnd1 = True Then
                        pstrRelatedRole = pobjLastRel.IRel.UID1
                    Else
                        pstrRelatedRole = pobjLastRel.IRel.UID2
                    End If
                End If

                Dim pobjtbdObject As IObject = Nothing

                'Then get the related rel object!!!

                For Each pobjtbdObject In pobjItems
                    pobjRelObjects = Nothing
                    If pstrIDefUID.EndsWith("_12") Then
                        pobjRelObjects = pobjtbdObject.GetEnd1Relationships().GetRels(pstrRelUID, Schema.Collection.ExpandRelationSource.Client)

                        If pobjRelObjects.Count > 0 Then
                            pobjNewItems.AddRange(pobjRelObjects)
                        End If

                    ElseIf pstrIDefUID.EndsWith("_21") Then
                        pobjRelObjects = pobjtbdObject.GetEnd2Relationships().GetRels(pstrRelUID, Schema.Collection.ExpandRelationSource.Client)

                        If pobjRelObjects.Count > 0 Then
                            pobjNewItems.AddRange(pobjRelObjects)
                        End If

                    End If
                Next


                If pobjNewItems.Count > 0 Then
                    pintCnt += 1
                    pobjProperty = Me.OnPartExpandColumnItemForRels(pobjRelatedItem, pobjNewItems, pobjLastRel, parrPathDefs, pintCnt, blnIsEnd1, pstrRelatedRole)
                Else
                    'Copy the relationship information from this relationships instance !! RAR-16139
                    Dim pstrInternalRelName As String = parrPathDefs(parrPathDefs.Length - 1)

                    ' When no relationships lead on, the result is built from the last object
                    ' examined. For a single value, "-Rel" is appended to the last path segment's
                    ' name.
                    Dim pblnAppend As Boolean = False
                    If Not blnIsEnd1 Then
                        If pobjLastRel.Max2 = "*" Then
                            pblnAppend = True
                        End If
                    Else
                        If pobjLastRel.Max1 = "*" Then
                            pblnAppend = True
                        End If
                    End If

                    'Always copy it from parent only when appending is false
                    If pblnAppend = False Then
                        pobjProperty = New SPF.Client.Schema.Model.RelatedItemProperty(String.Concat(pstrInternalRelName, "-Rel"), pstrRelatedRole, Not blnIsEnd1, pobjtbdObject, pobjLastRel.IObject.UID)
                    Else
                        pobjProperty = New SPF.Client.Schema.Model.RelatedItemsProperty(pstrInternalRelName, pstrRelatedRole, Not blnIsEnd1, pobjLastRel, pobjtbdObject, parrPathDefs)
                    End If

                    CType(pobjProperty, SPF.Client.Schema.Model.Property).SetInterface(pobjRelatedItem)
                End If

            End If

            Return pobjProperty

        End Function

        ''' <summary>
        ''' Asks for the property's interface, scope and default value. The interface UID is stored
        ''' in the session's PropertiesInterfaceUID map, added or overwritten, and the default is
        ''' set on pobjRelatedItem. Any exception, a reply with exceptions or an Unknown scope
        ''' returns Nothing.
        ''' </summary>
        Private Function GetAttributeFromServer(pstrPropertyDefUID As String, pobjRelatedItem As IObject) As SmartComponentModel.ISmartAttribute
            Dim pobjProperty As SmartComponentModel.ISmartAttribute = Nothing

            Try
                Dim pstrDefaultValue As String
                Dim pstrInterfaceDefUID As String
                Dim pstrScopeTypeUID As String
                Dim pobjScopedBy As Model.ScopedByTypes

                Dim pobjRequest As New ServerRequest(Me.SPFSession, "GetPropertyDetails")
                pobjRequest.AddQueryElement("PropertyDefUID", pstrPropertyDefUID)
                pobjRequest.Execute()
                pstrInterfaceDefUID = pobjRequest.Response.SelectSingleNode("/Reply/InterfaceDefUID").InnerText
                pstrScopeTypeUID = pobjRequest.Response.SelectSingleNode("/Reply/ScopedBy").InnerText
                pstrDefaultValue = pobjRequest.Response.SelectSingleNode("/Reply/DefaultValue").InnerText

                pobjScopedBy = Me.GetScopedBy(pstrScopeTypeUID)

                If Not pobjRequest.HasExceptions AndAlso Not pobjScopedBy = Model.ScopedByTypes.Unknown Then
                    If Not Me.SPFSession.PropertiesInterfaceUID.ContainsKey(pstrPropertyDefUID) Then
                        Me.SPFSession.PropertiesInterfaceUID.Add(pstrPropertyDefUID, pstrInterfaceDefUID)
                    Else
                        Me.SPFSession.PropertiesInterfaceUID.Item(pstrPropertyDefUID) = pstrInterfaceDefUID
                    End If

                    pobjRelatedItem.Interfaces(pstrInterfaceDefUID).Properties(pstrPropertyDefUID).ScopedBy = pobjScopedBy

                    pobjRelatedItem.Interfaces(pstrInterfaceDefUID).Properties(pstrPropertyDefUID).SetValue(pobjScopedBy, pstrDefaultValue)

                    'Set a return property to be the attribute set on pobjRelatedItem
                    pobjProperty = pobjRelatedItem.Interfaces(Me.SPFSession.PropertiesInterfaceUID.Item(pstrPropertyDefUID), True).Properties(pstrPropertyDefUID, True)
                End If


            Catch ex As Exception
                pobjProperty = Nothing
            End Try

            Return pobjProperty

        End Function

        Private Function GetScopedBy(ByVal pstrScopeTypeUID As String) As Model.ScopedByTypes

            Dim pobjScopedBy As Model.ScopedByTypes = Model.ScopedByTypes.Unknown

            Dim pstrExistingScope As String
            Dim pstrExistingScopeEnumType As String

            ' Built-in scope names are matched without regard to case, and every "stringN" width
            ' maps to String. Any other scope is looked up by value in PropertiesScopedByUID and
            ' counts as Enum only when its type is EnumListType or EnumListLevelType; otherwise it
            ' is Unknown.
            Select Case pstrScopeTypeUID.ToLower
                Case "string", "string8", "string16", "string32", "string64", "string128", "string256"
                    pobjScopedBy = Model.ScopedByTypes.String

                Case "boolean"
                    pobjScopedBy = Model.ScopedByTypes.Boolean
                Case "spfdatetime"
                    pobjScopedBy = Model.ScopedByTypes.Date
                Case "ymd"
                    pobjScopedBy = Model.ScopedByTypes.YMD
                Case "int"
                    pobjScopedBy = Model.ScopedByTypes.Integer
                Case "double"
                    pobjScopedBy = Model.ScopedByTypes.Double
                Case "yesno"
                    pobjScopedBy = Model.ScopedByTypes.YesNo

                Case "url"
                    pobjScopedBy = Model.ScopedByTypes.Url

                Case Else

                    pstrExistingScope = System.Linq.Enumerable.FirstOrDefault(Of System.Collections.Generic.KeyValuePair(Of String, String))(Me.SPFSession.PropertiesScopedByUID, Function(x) x.Value = pstrScopeTypeUID).Key
                    If Not String.IsNullOrWhiteSpace(pstrExistingScope) Then
                        ' The reverse lookup takes the first key whose value equals the scope UID
                        ' exactly.
                        pstrExistingScopeEnumType = Me.SPFSession.PropertiesScopedBy.Item(pstrExistingScope)
                        If String.Compare(pstrExistingScopeEnumType, "EnumListType", True) = 0 OrElse String.Compare(pstrExistingScopeEnumType, "EnumListLevelType", True) = 0 Then
                            pobjScopedBy = Model.ScopedByTypes.Enum
                        End If

                    End If


            End Select

            Return pobjScopedBy

        End Function

        Public Function GetHistoricalData() As SPF.Client.Schema.Collection.IObjectDictionary
            Dim pobjRequest As ServerRequest

            pobjRequest = Me.SPFSession.CreateRequest("HistoricalData")
            pobjRequest.AddQueryElement("OBID", Me.IObject.OBID)
            pobjRequest.Execute()

            Dim pcolHistoricalObjects As New Collection.ObjectDictionary(Me.SPFSession)
            Dim pobjIObject As IObject = Me.SPFSession.InstantiateObjectIntoContainer(pcolHistoricalObjects, DirectCast(pobjRequest.Response.SelectSingleNode("/Reply/Objects").FirstChild, XmlElement))
            Dim pnodRels As XmlNode = pobjRequest.Response.SelectSingleNode("/Reply/Relationships")
            If Not pnodRels Is Nothing Then

                Dim objObjects As IEnumerator = pnodRels.ChildNodes.GetEnumerator()
                Dim objObject As XmlNode
                Do While objObjects.MoveNext
                    objObject = DirectCast(objObjects.Current, XmlNode)

                    If Not objObject.SelectSingleNode("IRel") Is Nothing Then
                        pobjIObject = Me.SPFSession.InstantiateObjectIntoContainer(pcolHistoricalObjects, DirectCast(objObject, XmlElement))
                    End If

                Loop
            End If

            Return pcolHistoricalObjects

        End Function

        ''' <summary>
        ''' Returns the name and/or description of the item depending on the picklist display setting of the session.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDisplayValueBasedonPicklist() As String
            Dim pstrValue As String = Me.Name
            Dim pstrName As String
            Dim pstrDescription As String
            If Not Me.SPFSession Is Nothing Then

                pstrName = Me.Name
                pstrDescription = Me.Description

                ' AutoForNLF shows only the name. DescriptionFirst shows the description, or the
                ' name when the description is blank. Any other mode shows "Name, Description",
                ' for example "P-101, Feed pump", or the name alone.
                Select Case Me.SPFSession.PicklistItemDisplay
                    Case Administration.SPFSession.PicklistItemDisplayTypes.AutoForNLF
                        pstrValue = pstrName

                    Case Administration.SPFSession.PicklistItemDisplayTypes.DescriptionFirst
                        If String.IsNullOrWhiteSpace(pstrDescription) Then
                            pstrValue = pstrName
                        Else
                            pstrValue = pstrDescription
                        End If

                    Case Else
                        If Not String.IsNullOrWhiteSpace(pstrDescription) Then
                            pstrValue = pstrName & ", " & pstrDescription
                        Else
                            pstrValue = pstrName
                        End If
                End Select

            End If
            Return pstrValue
        End Function

#End Region


#Region "Object Life Cycle Control (Commit/Delete/Undelete/Terminate)"

        Public Sub SetUpdated()
            ' The local current time becomes LastUpdatedDate. OnSetXmlNode compares this value
            ' with the server's date on the next refresh.
            Me.mtypStatus = SPF.Client.Schema.Model.ObjectStatus.Updated
            Me.LastUpdatedDate = SPFDate.CreateLocal(Date.Now)

        End Sub

        ''' <summary>
        ''' Deletes only this object, not related ojects as well
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Delete()
            Dim pobjRequest As ServerRequest
            ' Only the server request is sent here. Local relationship cleanup is in OnDelete,
            ' which this method does not call.
            pobjRequest = Me.SPFSession.CreateRequest("Delete")
            pobjRequest.AddQueryElement(Me.GetObjectsNode())
            pobjRequest.Execute()

            'Should check the response for an exception as a deletion cannot apply for all!
            If Not pobjRequest.Response.SelectSingleNode("/Reply/Container/*/*/@DynMessage") Is Nothing Then
                ' Only the first DynMessage found in the reply is checked. A non-empty message is
                ' raised as SPFException 6361 after the request has already executed.
                Dim strMessage As String = pobjRequest.Response.SelectSingleNode("/Reply/Container/*/*/@DynMessage").Value
                If Not strMessage = "" Then
                    'Raise an SPFException
                    Throw New SPFException(6361, strMessage)
                End If
            End If


        End Sub

        ''' <summary>
        ''' Clears the relationship dependencies and raises the deleted event.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Sub OnDelete()

            Me.ClearUpRelDependencies()

            ' Raise the deleted event.
            RaiseEvent Deleted(Me)

        End Sub

        ''' <summary>
        ''' A relationship removes itself from both ends and re-applies each end's current node. Any
        ''' other object detaches each of its relationships from the opposite end and refreshes that
        ''' end. It clears its own collections only after the loops, so they are not changed while
        ''' enumerated.
        ''' </summary>
        Private Sub ClearUpRelDependencies()

            If Me.ClassDefinitionUID = "Rel" Then
                Dim pobjRelInterface As IRel = CType(Me.Interfaces("IRel"), IRel)

                Dim pobjEnd1Object As IObject = pobjRelInterface.GetEnd1
                If Not pobjEnd1Object Is Nothing Then
                    pobjEnd1Object.GetEnd1Relationships().Remove(pobjRelInterface)
                    ' Refresh with the end's own GetNode re-runs OnSetXmlNode on its current state
                    ' with no query configuration. That raises Refreshed, or Terminated, on the
                    ' end.
                    pobjEnd1Object.Refresh(CType(pobjEnd1Object.GetNode(), XmlElement), Nothing)
                End If

                Dim pobjEnd2Object As IObject = pobjRelInterface.GetEnd2
                If Not pobjEnd2Object Is Nothing Then
                    pobjEnd2Object.GetEnd2Relationships().Remove(pobjRelInterface)
                    pobjEnd2Object.Refresh(CType(pobjEnd2Object.GetNode(), XmlElement), Nothing)
                End If

            Else
                'End 1 Relationships
                For Each pobjRel As IObject In Me.GetEnd1Relationships()
                    Dim pobjRelInterface As IRel = CType(pobjRel.Interfaces("IRel"), IRel)

                    Dim pobjDependentObject As IObject = Nothing
                    pobjDependentObject = pobjRelInterface.GetEnd2
                    If Not pobjDependentObject Is Nothing Then
                        pobjDependentObject.GetEnd2Relationships().Remove(pobjRelInterface)
                        pobjDependentObject.Refresh(CType(pobjDependentObject.GetNode(), XmlElement), Nothing)
                    End If
                Next

                Me.GetEnd1Relationships.Clear()

                'End 2 Relationships
                For Each pobjRel As IObject In Me.GetEnd2Relationships()
                    Dim pobjRelInterface As IRel = CType(pobjRel.Interfaces("IRel"), IRel)

                    Dim pobjDependentObject As IObject = Nothing
                    pobjDependentObject = pobjRelInterface.GetEnd1
                    If Not pobjDependentObject Is Nothing Then
                        pobjDependentObject.GetEnd1Relationships().Remove(pobjRelInterface)
                        pobjDependentObject.Refresh(CType(pobjDependentObject.GetNode(), XmlElement), Nothing)
                    End If
                Next

                Me.GetEnd2Relationships.Clear()
            End If


        End Sub

        Public Sub Terminate()
            ' Only the server request is sent here. Local cleanup is in OnTerminate, which this
            ' method does not call.
            Dim pobjRequest As ServerRequest
            pobjRequest = Me.SPFSession.CreateRequest("Terminate")
            pobjRequest.AddQueryElement(Me.GetObjectsNode())
            pobjRequest.Execute()

            'Should check the response for an exception as a termination cannot apply for all!
            If Not pobjRequest.Response.SelectSingleNode("/Reply/Container/*/*/@DynMessage") Is Nothing Then
                Dim strMessage As String = pobjRequest.Response.SelectSingleNode("/Reply/Container/*/*/@DynMessage").Value
                If Not strMessage = "" Then
                    'Raise an SPFException
                    Throw New SPFException(6361, strMessage)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Called by Refresh if the object has been terminated; the relevant collections are notified.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Sub OnTerminate()

            Me.ClearUpRelDependencies()

            ' Raise the terminated event.
            RaiseEvent Terminated(Me)

        End Sub

#End Region

        Public Function IsTerminated() As Boolean
            'ApplyEffectivity is a user runtime boolean, when set the item is never reported as terminated
            If Me.SPFSession.ApplyEffectivity Then
                Return False
            Else
                ' An object counts as terminated when its termination date differs from
                ' SPFDate.TerminationDate. With ApplyEffectivity set, it never counts as
                ' terminated.
                Return Not Me.IObject.TerminationDate.ServerDate.Equals(SPF.SPFDate.TerminationDate.ServerDate)
            End If

        End Function

#Region "SPF Merge object functions"

        ''' <summary>
        ''' If the item is terminated at config (by a merge operation) this will return 
        ''' true (only in version)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IsTerminatedAtConfig() As Boolean
            Dim pstrStatus As String
            If Me.Interfaces.Contains("ISPFMergableItem") AndAlso Me.Interfaces("ISPFMergableItem").Properties.Contains("SPFMergeStatus") Then
                pstrStatus = Me.Interfaces("ISPFMergableItem").Properties("SPFMergeStatus").ToDisplayString.ToUpper
                ' The status is upper-cased before comparing, so any casing matches.
                ' DeletedAtConfig counts the same as TerminatedAtConfig.
                If pstrStatus = "TERMINATEDATCONFIG" Or pstrStatus = "DELETEDATCONFIG" Then
                    Return True
                End If
            End If
            Return False
        End Function

#End Region

#Region "Location Commit, ExportAsXML, Refresh and Terminate could be called from the server."


        ''' <summary>
        ''' Commits only this object!!! not other related objects.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Commit()


            ' Only this object goes into the one-item dictionary, so related objects are not
            ' committed.
            Dim pcolDictCreate As New SPF.Client.Schema.Collection.ObjectDictionary(Me.SPFSession)

            pcolDictCreate.Add(Me)

            pcolDictCreate.Commit()

        End Sub


        Public Function Export() As String
            Return Me.Export(True)
        End Function

        Public Function Export(ByVal pboolExportContainerID As Boolean) As String
            Dim pobjDoc As New XmlDocument
            Dim pstrXML As String = ""

            Dim strSpace As String = "  "

            ' The result is an indented fragment, not a document. It holds the class element with
            ' IObject first (UID, Name, Description and optionally ContainerID) and one element
            ' per other interface. Example: "  <Pump>", "    <IObject UID="U1" Name="P-101"
            ' .../>", "  </Pump>". Interface elements are built through XmlDocument, so their
            ' attribute values are escaped.
            pstrXML &= strSpace & "<" & Me.ClassDefinitionUID & ">" & vbNewLine
            'Do IObject first
            Dim pobjIObject As SPF.Client.Schema.Model.IInterface
            Dim pnodIdentity As XmlElement
            With Me.Interfaces.Item("IObject")
                pnodIdentity = pobjDoc.CreateElement(.InterfaceDefinitionUID)
                pnodIdentity.SetAttribute("UID", .Properties.Item("UID").DisplayValue)
                pnodIdentity.SetAttribute("Name", .Properties.Item("Name").DisplayValue)
                pnodIdentity.SetAttribute("Description", .Properties.Item("Description").DisplayValue)
                If pboolExportContainerID Then
                    pnodIdentity.SetAttribute("ContainerID", .Properties.Item("ContainerID").DisplayValue)
                End If
            End With

            pstrXML &= strSpace & strSpace & pnodIdentity.OuterXml & vbNewLine

            Dim pnodInterface As XmlElement
            Dim pobjProperty As SPF.Client.Schema.Model.Property
            Dim pstrPropertyDefUID As String

            For Each pobjIObject In Me.Interfaces
                If Not pobjIObject.InterfaceDefinitionUID = "IObject" Then
                    pnodInterface = pobjDoc.CreateElement(pobjIObject.InterfaceDefinitionUID)

                    For Each pobjProperty In pobjIObject.Properties
                        'Only export if values
                        If Not pobjProperty.ToString Is Nothing Then
                            ' Properties whose ToString is Nothing are skipped; an empty string is
                            ' still exported. Identity, domain and LastUpdatedDate properties are
                            ' left out, matched on the upper-cased UID.
                            pstrPropertyDefUID = pobjProperty.PropertyDefinitionUID.ToUpper
                            Select Case pstrPropertyDefUID
                                Case "OBID", "DOMAINUID", "OBID1", "OBID2", "DOMAINUID1", "DOMAINUID2", "LASTUPDATEDDATE"
                                    'Do not export the OBID,DOMAINUID attributes or the LastUpdatedDate
                                    Continue For
                            End Select

                            ' Enum values keep only the text before the first colon, so "E1:Open"
                            ' is exported as "E1".
                            Select Case pobjProperty.ScopedBy
                                Case SPF.Client.Schema.Model.ScopedByTypes.Enum
                                    'Handle for enums
                                    If pobjProperty.ToString.IndexOf(":"c) > -1 Then
                                        Dim pstrItemUID As String
                                        'Use the UID only
                                        pstrItemUID = pobjProperty.ToString.Substring(0, pobjProperty.ToString.IndexOf(":"c))
                                        pnodInterface.SetAttribute(pobjProperty.PropertyDefinitionUID, pstrItemUID)
                                    Else
                                        pnodInterface.SetAttribute(pobjProperty.PropertyDefinitionUID, pobjProperty.ToString)
                                    End If
                                Case Else
                                    pnodInterface.SetAttribute(pobjProperty.PropertyDefinitionUID, pobjProperty.ToString)
                            End Select
                        End If
                    Next


                    pstrXML &= strSpace & strSpace & pnodInterface.OuterXml & vbNewLine
                End If

            Next

            pstrXML &= strSpace & "</" & Me.ClassDefinitionUID & ">"
            Return pstrXML

        End Function


        Public Function ExportNLF() As String
            Return Me.ExportNLF(True)
        End Function

        ''' <summary>
        ''' Will return the NLF for the complete item.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExportNLF(ByVal pboolExportContainerID As Boolean) As String

            ' The flat load format has a ".Class" line followed by "..Property|Value" lines. Rel
            ' objects get no class line at this point; their DefUID property supplies one below.
            Dim sbNLF As New StringBuilder()

            If Not Me.ClassDefinitionUID = "Rel" Then
                sbNLF.Append(String.Concat(".", Me.ClassDefinitionUID, vbNewLine))
            End If

            Dim pobjIObject As SPF.Client.Schema.Model.IInterface

            With Me.Interfaces.Item("IObject")
                sbNLF.Append(String.Concat("..Name|", .Properties.Item("Name").DisplayValue, vbNewLine))
                sbNLF.Append(String.Concat("..Description|", .Properties.Item("Description").DisplayValue, vbNewLine))
                If pboolExportContainerID Then
                    sbNLF.Append(String.Concat("..ContainerID|", .Properties.Item("ContainerID").DisplayValue, vbNewLine))
                End If
            End With


            Dim pobjProperty As SPF.Client.Schema.Model.Property
            Dim pstrPropertyDefUID As String
            Dim pstrPropertyName As String


            For Each pobjIObject In Me.Interfaces
                If Not pobjIObject.InterfaceDefinitionUID = "IObject" Then

                    For Each pobjProperty In pobjIObject.Properties

                        'Only export if values
                        If Not pobjProperty.ToString Is Nothing Then

                            pstrPropertyDefUID = pobjProperty.PropertyDefinitionUID.ToUpper
                            Select Case pstrPropertyDefUID
                                Case "OBID", "DOMAINUID", "OBID1", "OBID2", "DOMAINUID1", "DOMAINUID2", "LASTUPDATEDDATE"
                                    'Do not export the OBID,DOMAINUID attributes
                                    Continue For
                                Case "UID1"

                                    ' For a relationship, UID1 and UID2 are written as NAME1 and
                                    ' NAME2 with the end object's name when that end resolves, and
                                    ' as the raw UID otherwise. These cases require an IRel
                                    ' interface on the object.
                                    If Not CType(Me.IObject.Interfaces("IRel"), IRel).GetEnd1 Is Nothing Then
                                        sbNLF.Append(String.Concat("..NAME1|", CType(Me.IObject.Interfaces("IRel"), IRel).GetEnd1.Name, vbNewLine))
                                    Else
                                        sbNLF.Append(String.Concat("..", pobjProperty.PropertyDefinitionUID, "|", pobjProperty.ToString, vbNewLine))
                                    End If

                                    Continue For
                                Case "UID2"
                                    If Not CType(Me.IObject.Interfaces("IRel"), IRel).GetEnd2 Is Nothing Then
                                        sbNLF.Append(String.Concat("..NAME2|", CType(Me.IObject.Interfaces("IRel"), IRel).GetEnd2.Name, vbNewLine))
                                    Else
                                        sbNLF.Append(String.Concat("..", pobjProperty.PropertyDefinitionUID, "|", pobjProperty.ToString, vbNewLine))
                                    End If

                                    Continue For
                            End Select

                            Select Case pobjProperty.ScopedBy
                                Case SPF.Client.Schema.Model.ScopedByTypes.Enum
                                    'Handle for enums
                                    If pobjProperty.ToString.IndexOf(":"c) > -1 Then
                                        pstrPropertyName = pobjProperty.ToString.Substring(0, pobjProperty.ToString.IndexOf(":"c))
                                        sbNLF.Append(String.Concat("..", pobjProperty.PropertyDefinitionUID, "|", pstrPropertyName, vbNewLine))
                                    Else
                                        sbNLF.Append(String.Concat("..", pobjProperty.PropertyDefinitionUID, "|", pobjProperty.ToString, vbNewLine))
                                    End If

                                Case Else
                                    'A Rel file does not need a DefUID to make sense, so use the DefUID as the class if applicable.
                                    If pobjProperty.PropertyDefinitionUID = "DefUID" Then
                                        ' The DefUID line is inserted at the top instead of
                                        ' appended: "RelA" gives ".RelA" as the first line, and an
                                        ' empty DefUID gives ".Rel". This happens for any object
                                        ' that has a DefUID property.
                                        If pobjProperty.ToString.Length > 0 Then
                                            sbNLF.Insert(0, String.Concat(".", pobjProperty.ToString(), vbNewLine), 1)
                                        Else
                                            sbNLF.Insert(0, ".Rel" & vbNewLine, 1)
                                        End If
                                    Else
                                        ' Only here are "|" characters escaped, so "A|B" becomes
                                        ' "A\|B". Enum, NAME1/NAME2 and UID1/UID2 values are
                                        ' written as they are.
                                        sbNLF.Append(String.Concat("..", pobjProperty.PropertyDefinitionUID, "|", pobjProperty.ToString.Replace("|", "\|"), vbNewLine))
                                    End If

                            End Select

                        End If
                    Next

                End If

            Next

            Return sbNLF.ToString


        End Function

        Public Sub Refresh(ByVal pobjQueryContext As SPF.Client.Configuration.SPFConfiguration)
            ' This refresh uses the object's own OBID and DomainUID.
            Me.Refresh(Me.OBID, Me.DomainUID, pobjQueryContext)
        End Sub

        Public Sub Refresh(ByVal pstrOBID As String, ByVal pobjQueryContext As SPF.Client.Configuration.SPFConfiguration)
            Me.Refresh(pstrOBID, "", pobjQueryContext)
        End Sub

        ''' <summary>
        ''' Gets the object from the server and refreshes the matching objects in the master collection.
        ''' </summary>
        ''' <param name="pstrOBID"></param>
        ''' <param name="pstrDomainUID"></param>
        ''' <remarks></remarks>
        Public Sub Refresh(ByVal pstrOBID As String, ByVal pstrDomainUID As String, ByVal pobjQueryContext As SPF.Client.Configuration.SPFConfiguration)

            Try

                If Not pobjQueryContext Is Nothing Then
                    Me.SPFSession.ConfigurationQuery = pobjQueryContext
                End If

                Dim pobjRequest As ServerRequest = Me.SPFSession.CreateRequest("GetObjByOBID")
                Dim pxmlDom As New XmlDocument()
                Dim pnodObject As XmlElement
                pnodObject = pxmlDom.CreateElement("Object")
                pnodObject.SetAttribute("OBID", pstrOBID)
                ' An empty DomainUID omits the attribute from the request, as the single-argument
                ' overload does.
                If Not pstrDomainUID = "" Then
                    pnodObject.SetAttribute("DomainUID", pstrDomainUID)
                End If
                pobjRequest.AddQueryElement(pnodObject)
                pobjRequest.Execute()

                Dim pobjObject As IObject

                ' Every IObject in the reply whose OBID is in the master collection is refreshed,
                ' not only this instance. An object missing from the master collection is not
                ' touched.
                For Each pnodObjects As XmlElement In pobjRequest.Response.SelectNodes("/Reply/Container/child::*/child::IObject")

                    pobjObject = Me.SPFSession.MasterCollection.Item(pnodObjects.GetAttribute("OBID"))

                    If Not pobjObject Is Nothing Then

                        pobjObject.Refresh(DirectCast(pnodObjects.ParentNode, XmlElement), pobjQueryContext)

                    End If

                Next

            Catch ex As SPFException
                ' Bug 621: if the object no longer exists the server will throw exception 782: target object not found
                ' In that case the object is treated as deleted.
                If ex.GetBaseException.GetType() Is GetType(SPFServerException) Then
                    ' Server error 782 is treated as "the object no longer exists". Refreshing
                    ' with Nothing takes the deletion path, which clears relationships and raises
                    ' Deleted, instead of passing the error on. Every other error is rethrown.
                    If DirectCast(ex.GetBaseException(), SPFServerException).Number = 782 Then

                        'Can create a blank node to create a deletion event
                        Dim pnodElement As XmlElement = Nothing
                        Refresh(pnodElement, pobjQueryContext)

                    Else
                        Throw ex

                    End If
                Else
                    Throw ex
                End If

            End Try


        End Sub

        ''' <summary>
        ''' Refreshes the object from the supplied xml node, or deletes it if the node is nothing.
        ''' </summary>
        ''' <param name="pnodObject"></param>
        ''' <remarks>
        ''' The first call to a child object should not return the subsequent data. the entire structure is not automatically included as childnodes but placed as return properties.
        ''' </remarks>
        Public Sub Refresh(ByVal pnodObject As XmlElement, pobjQueryConfig As SPF.Client.Configuration.SPFConfiguration)

            'If the node does not exist then we have to delete the object
            If pnodObject Is Nothing Then
                ' A missing node means the object is gone. Its relationship links are cleared and
                ' Deleted is raised.
                Me.OnDelete()
            Else
                ' Termination state is captured before the new data is applied. Only a change from
                ' live to terminated, or to terminated at config, raises Terminated; an object
                ' that was already terminated just raises Refreshed. An object with an empty OBID
                ' is taken as not terminated.
                Dim pblnIsTerminated As Boolean = False
                Dim pblnIsTerminatedAtConfig As Boolean = False
                If Not Me.OBID = "" Then
                    pblnIsTerminated = Me.IsTerminated()
                    pblnIsTerminatedAtConfig = Me.IsTerminatedAtConfig()
                End If

                Me.OnSetXmlNode(pnodObject, pobjQueryConfig)

                'If the object has since been terminated then we need to propagate it through and raise the events
                'RMHSPF-15227, check for terminated at config too
                If (pblnIsTerminated = False And Me.IsTerminated()) Or
                    (pblnIsTerminatedAtConfig = False And Me.IsTerminatedAtConfig()) Then
                    Me.OnTerminate()
                Else
                    'Now raise a refreshed event
                    Me.OnRefresh()
                End If
            End If



        End Sub

        ''' <summary>
        ''' Sets the interfaces, properties, methods and relations of the object from the supplied xml node.
        ''' </summary>
        ''' <param name="pnodObject"></param>
        ''' <remarks></remarks>
        Protected Sub OnSetXmlNode(pnodObject As XmlElement, pobjQueryContext As Configuration.SPFConfiguration)

            ' IsInitialising reports True while the node is applied, and the Finally clears it
            ' even if parsing throws. Every child of the node must be an element, because each is
            ' cast to XmlElement.
            Try
                'Disabled property changed event.
                Me.mblnIsInitalising = True

                Dim pstrInterfaceDefinitionUID As String

                ' If All Interfaces are not present in the Data remove them
                If pnodObject.SelectSingleNode("IDynObjProps") Is Nothing Then
                    ' Interfaces are pruned only when the node has no IDynObjProps child. Every
                    ' interface other than IObject and IRel that is absent from the node is then
                    ' removed. When IDynObjProps is present, no interface is removed.
                    Dim pstrRemoveInterfaces As New Specialized.StringCollection
                    For Each pobjInterface As Model.IInterface In Me.Interfaces

                        pstrInterfaceDefinitionUID = pobjInterface.InterfaceDefinitionUID

                        If Not String.CompareOrdinal(pstrInterfaceDefinitionUID, "IObject") = 0 AndAlso
                            Not String.CompareOrdinal(pstrInterfaceDefinitionUID, "IRel") = 0 AndAlso
                            pnodObject.SelectSingleNode(pstrInterfaceDefinitionUID) Is Nothing Then
                            pstrRemoveInterfaces.Add(pstrInterfaceDefinitionUID)
                        End If

                    Next

                    For Each strInterfaceDefinitionUID As String In pstrRemoveInterfaces
                        Me.Interfaces.Remove(strInterfaceDefinitionUID)
                    Next

                End If

                'If the last updated date has changed then
                If Not Me.LastUpdatedDate Is Nothing Then
                    ' Cached methods, relations, complex objects and defaults are dropped when the
                    ' server's LastUpdatedDate differs from the cached one, or when the object is
                    ' flagged out of date. Includes objects other than this one are reset too. A
                    ' node without the attribute leaves all caches alone.
                    If Not pnodObject.SelectSingleNode("./IObject/@LastUpdatedDate") Is Nothing Then
                        If Not Object.Equals(SPFDate.CreateServer(pnodObject.SelectSingleNode("./IObject/@LastUpdatedDate").InnerText).ServerDate, Me.LastUpdatedDate.ServerDate) _
                            Or IsOutOfDate = True Then
                            Me.ResetRelsAndMethodsForRole()

                            For Each item As IObject In Me.GetIncludesObjects()
                                If Not item.OBID = Me.OBID Then
                                    item.ResetRelsAndMethodsForRole()
                                End If
                            Next

                        End If
                    End If
                Else
                    ' An object with no LastUpdatedDate yet, such as a first load, is always
                    ' reset.
                    Me.ResetRelsAndMethodsForRole()

                End If

                ' The dynamic attribute dictionaries are emptied and rebuilt only when the node
                ' carries IDynObjProps. Otherwise they keep their previous entries.
                If Not pnodObject.SelectSingleNode("IDynObjProps") Is Nothing Then
                    Me.DynRelAttributes.Clear()
                    Me.DynObjAttributes.Clear()
                End If

                Dim obji As System.Collections.IEnumerator

                ' The node's element name becomes the class definition UID, so a <Rel> node makes
                ' this object a Rel.
                Me.ClassDefinitionUID = pnodObject.Name
                obji = pnodObject.ChildNodes.GetEnumerator

                Dim pstrIterfaceName As String
                Do While obji.MoveNext

                    Dim pnodChild As XmlElement = DirectCast(obji.Current, XmlElement)
                    pstrIterfaceName = pnodChild.Name

                    Select Case pstrIterfaceName
                        'Edge definitions
                        Case "EdgeDefs"
                            ' RelLookaheadTime is given in milliseconds: "250" becomes 250 ms. A
                            ' missing or empty attribute leaves the collection's default.
                            Me.mobjEdgeDefsForRole = New Schema.Model.EdgeDefForRoleCollection(pobjQueryContext)
                            Dim pstrRelLTime As String = pnodChild.GetAttribute("RelLookaheadTime")
                            If Not String.IsNullOrEmpty(pstrRelLTime) Then
                                Me.mobjEdgeDefsForRole.RelLookaheadTime = TimeSpan.FromMilliseconds(CDbl(pstrRelLTime))
                            End If

                            Dim pobjEdgeDefs As System.Collections.IEnumerator = pnodChild.SelectNodes("*").GetEnumerator

                            Dim pnodEdgeDef As XmlElement

                            Do While pobjEdgeDefs.MoveNext
                                pnodEdgeDef = DirectCast(pobjEdgeDefs.Current, XmlElement)
                                ' A RelCount of -1 marks a count the node did not supply.
                                Dim pintRelCount As Integer = -1
                                Dim pattrRelCount As XmlAttribute = CType(pnodEdgeDef.SelectSingleNode("IEdgeDef/@RelCount"), XmlAttribute)
                                If Not pattrRelCount Is Nothing Then
                                    pintRelCount = Convert.ToInt32(pattrRelCount.Value)
                                End If

                                'Instantiate the edge defn object, it should be in the Master collection
                                Dim pobjIRelDef As IEdgeDef = Me.SPFSession.InstantiateObject(pnodEdgeDef).Interfaces("IEdgeDef")

                                Dim pstrRHMDefDateServerFormat As String = ""

                                Dim pAttr As XmlNode
                                pAttr = pnodEdgeDef.SelectSingleNode("IEdgeDef/@DynRHMTime")
                                If Not pAttr Is Nothing Then
                                    pstrRHMDefDateServerFormat = CType(pAttr, XmlAttribute).Value

                                End If

                                Me.mobjEdgeDefsForRole.Add(New SPF.Client.Schema.Model.EdgeDefForRole(pobjIRelDef, Me, "", pintRelCount, pstrRHMDefDateServerFormat))
                            Loop

                        Case "SPFMethods"
                            Me.mobjSPFMethodsForRole = New Schema.Model.SPFMethodForRoleCollection(pobjQueryContext, SPFSession.ConfigurationCreate)

                            Dim pobjItems As System.Collections.IEnumerator = pnodChild.SelectNodes("*").GetEnumerator

                            Dim pnodMethod As XmlElement
                            Dim pobjISPFMethod As ISPFMethod

                            Do While pobjItems.MoveNext
                                pnodMethod = DirectCast(pobjItems.Current, XmlElement)
                                'Always attempt to instantiate in to the master collection, return the instance created or retrieved from the collection
                                pobjISPFMethod = CType(Me.SPFSession.InstantiateObject(pnodMethod).Interfaces("ISPFMethod"), ISPFMethod)

                                Me.mobjSPFMethodsForRole.Add(pobjISPFMethod, Me)

                            Loop

                        Case "Defaults"

                            ' Defaults must contain a Method element with a UID attribute. An
                            ' empty UID keeps the UID already stored, which
                            ' ResetRelsAndMethodsForRole may already have set to "".
                            Me.mobjDefaultEdgeDefs = Me.SPFSession.InstantiateContainer(pnodChild.SelectSingleNode("Edges"))
                            Me.mobjDefaultGraphDefs = Me.SPFSession.InstantiateContainer(pnodChild.SelectSingleNode("Graphs"))

                            'mstrDefaultMethodUID will only be populated when a default method was returned
                            If Not CType(pnodChild.SelectSingleNode("Method"), XmlElement).Attributes.Item("UID").Value = "" Then
                                Me.mstrDefaultMethodUID = CType(pnodChild.SelectSingleNode("Method"), XmlElement).Attributes.Item("UID").Value
                            End If

                        ' Object children carry no interface data here and are skipped.
                        Case "Object"

                        Case Else

                            Dim pobjInterface As SPF.Client.Schema.Model.IInterface = Me.Interfaces.Item(pnodChild.Name)

                            ' Property pruning is skipped while the session is initialising, and
                            ' always for IObject and IRel. Otherwise, properties with a known
                            ' ScopedBy that the node no longer lists are removed. They are
                            ' gathered into a separate dictionary first, so the interface's own
                            ' collection is not changed while it is enumerated.
                            If Me.SPFSession.IsInitializing = False Then

                                If Not pobjInterface.InterfaceDefinitionUID = "IObject" And Not pobjInterface.InterfaceDefinitionUID = "IRel" Then

                                    'Propeties in the interface that were not returned must be removed from 
                                    'the structure.
                                    Dim pdictOfPropertiesToRemove As SPF.Client.Schema.Model.PropertyDictionary = New Model.PropertyDictionary(Nothing)

                                    For Each pobjPropertyToCheck As Model.Property In pobjInterface.Properties

                                        Dim pstrPropertyDefUID As String = pobjPropertyToCheck.PropertyDefinitionUID

                                        If Not pobjInterface.Properties.Item(pstrPropertyDefUID).ScopedBy = SPF.Client.Schema.Model.ScopedByTypes.Unknown Then
                                            If pnodChild.GetAttributeNode(pstrPropertyDefUID) Is Nothing Then
                                                pdictOfPropertiesToRemove.Add(pobjInterface.Properties.Item(pstrPropertyDefUID))
                                            End If
                                        End If

                                    Next

                                    Dim objPropertitesToRemove As IDictionaryEnumerator
                                    objPropertitesToRemove = pdictOfPropertiesToRemove.GetEnumerator()

                                    Do While objPropertitesToRemove.MoveNext

                                        pobjInterface.Properties.Remove(CType(objPropertitesToRemove.Value, Model.Property))

                                    Loop

                                End If

                            End If


                            Dim objAttribute As Xml.XmlAttribute

                            ' Each attribute of the interface element is written as a property
                            ' value. Child elements hold per-value records, which
                            ' OnExtractPropertyValues reads.
                            For Each objAttribute In pnodChild.Attributes
                                pobjInterface.Properties.Item(objAttribute.Name).SetValue(objAttribute.Value)
                            Next

                            If Not pnodChild.ChildNodes Is Nothing Then

                                Dim pstrPropertyDefUID As String
                                Dim pobjProperty As Model.Property
                                Dim objBranch As System.Collections.IEnumerator = pnodChild.ChildNodes.GetEnumerator

                                Dim pnodPropertyValue As XmlNode
                                'Process property values associated with the current property
                                Do While objBranch.MoveNext

                                    pnodPropertyValue = DirectCast(objBranch.Current, XmlNode)
                                    pstrPropertyDefUID = pnodPropertyValue.Name

                                    pobjProperty = pobjInterface.Properties.Item(pstrPropertyDefUID)

                                    Me.OnExtractPropertyValues(pobjProperty, pnodPropertyValue.ChildNodes)

                                Loop

                            End If

                            ' Dynamic relationship and object properties are copied into
                            ' DynRelAttributes and DynObjAttributes, with Unknown scope defaulted
                            ' to String. Repeated keys overwrite. The interface itself is then
                            ' removed, so it is not listed, exported or compared with the real
                            ' interfaces.
                            If pnodChild.Name = "IDynRelProps" Then

                                Dim objProps As IDictionaryEnumerator = pobjInterface.Properties.GetEnumerator

                                Do While objProps.MoveNext
                                    Dim pobjProp = DirectCast(objProps.Value, Model.Property)
                                    If pobjProp.ScopedBy = Model.ScopedByTypes.Unknown Then
                                        pobjProp.ScopedBy = Model.ScopedByTypes.String
                                    End If

                                    If Not Me.DynRelAttributes.ContainsKey(CStr(objProps.Key)) Then
                                        Me.DynRelAttributes.Add(CStr(objProps.Key), DirectCast(objProps.Value, SmartComponentModel.ISmartAttribute))
                                    Else
                                        Me.DynRelAttributes(CStr(objProps.Key)) = DirectCast(objProps.Value, SmartComponentModel.ISmartAttribute)
                                    End If

                                Loop

                                Me.Interfaces.Remove(pobjInterface)

                            ElseIf pnodChild.Name = "IDynObjProps" Then

                                Dim objProps As IDictionaryEnumerator = pobjInterface.Properties.GetEnumerator

                                Do While objProps.MoveNext
                                    Dim pobjProp = DirectCast(objProps.Value, Model.Property)
                                    If pobjProp.ScopedBy = Model.ScopedByTypes.Unknown Then
                                        pobjProp.ScopedBy = Model.ScopedByTypes.String
                                    End If

                                    If Not Me.DynObjAttributes.ContainsKey(CStr(objProps.Key)) Then
                                        Me.DynObjAttributes.Add(CStr(objProps.Key), DirectCast(objProps.Value, SmartComponentModel.ISmartAttribute))
                                    Else
                                        Me.DynObjAttributes(CStr(objProps.Key)) = DirectCast(objProps.Value, SmartComponentModel.ISmartAttribute)
                                    End If

                                Loop

                                Me.Interfaces.Remove(pobjInterface)

                            End If
                    End Select

                Loop

                ' Applying a full node clears the out-of-date flag, even when the caches were
                ' kept.
                Me.IsOutOfDate = False

                ' A relationship registers itself in its ends' collections so they can expand it
                ' from the cache. An end raises Refreshed only when the relationship was newly
                ' added. Both ends must resolve; otherwise neither is updated.
                If Me.ClassDefinitionUID = "Rel" Then
                    ' If I am a Relationship Object then ensure that the end objects know about this relationship
                    ' so that they can expand it.
                    Dim pstrExpandedRelDef As String = ""
                    Dim pobjRelInterface As IRel = CType(Me.Interfaces.Item("IRel"), IRel)

                    If (Not pobjRelInterface.GetEnd1 Is Nothing) And (Not pobjRelInterface.GetEnd2 Is Nothing) Then
                        'Add Me to both the end's collections

                        Dim pobjEnd1 As IObject = pobjRelInterface.GetEnd1
                        Dim pobjEnd1EndRelationship As Schema.Collection.IRelDictionary = pobjEnd1.GetEnd1Relationships
                        If Not pobjEnd1EndRelationship.Contains(pobjRelInterface) Then
                            pobjEnd1EndRelationship.Add(pobjRelInterface)
                            pobjEnd1.OnRefresh()
                        End If


                        Dim pobjEnd2 As IObject = pobjRelInterface.GetEnd2
                        Dim pobjEnd2EndRelationship As Schema.Collection.IRelDictionary = pobjEnd2.GetEnd2Relationships
                        If Not pobjEnd2EndRelationship.Contains(pobjRelInterface) Then
                            pobjEnd2EndRelationship.Add(pobjRelInterface)
                            pobjEnd2.OnRefresh()
                        End If

                    End If

                    ' A terminated relationship marks both ends out of date, so their next
                    ' GetMethods or GetRelations call refetches.
                    If pobjRelInterface.IObject.IsTerminated Then
                        If Not pobjRelInterface.GetEnd1 Is Nothing Then
                            pobjRelInterface.GetEnd1.IsOutOfDate = True
                        End If

                        If Not pobjRelInterface.GetEnd2 Is Nothing Then
                            pobjRelInterface.GetEnd2.IsOutOfDate = True
                        End If

                    End If

                End If

            Finally
                'Re-enable property changed event
                Me.mblnIsInitalising = False
            End Try

        End Sub

        Protected Friend Sub OnRefresh()
            If Not Me.SuppressRefresh Then
                RaiseEvent Refreshed(Me)
            End If
        End Sub


        ''' <summary>
        ''' Is called when the object is set as out of date. The cached methods, relations, complex objects
        ''' and defaults are no longer valid and are cleared.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Sub ResetRelsAndMethodsForRole()

            ' Complex objects and every default are dropped along with methods and relations, so
            ' each is rebuilt on next access.
            Me.mobjEdgeDefsForRole = Nothing
            Me.mobjSPFMethodsForRole = Nothing

            'Can gather these again if need be
            Me.mobjComplexObjects = Nothing

            Me.mstrDefaultMethodUID = ""
            Me.mobjDefaultMethod = Nothing
            Me.mobjDefaultEdgeDefs = Nothing
            Me.mobjDefaultGraphDefs = Nothing

        End Sub

        ''' <summary>
        ''' Each child node is one value record of the property. CreationDate and CreationUser
        ''' attributes are required. DisplayName, SourceDomainUID, InconsistentInd, TerminationDate
        ''' and TerminationUser default to "". After the loop, the property's own SourceDomainUID is
        ''' the last record's value.
        ''' </summary>
        Private Sub OnExtractPropertyValues(ByVal pobjProperty As Model.Property, ByVal pnodPropertyValues As XmlNodeList)
            Dim pnodPropertyVal As XmlNode
            Dim objPropertyValues As System.Collections.IEnumerator

            Dim pobjPropValue As Model.PropertyVal

            Dim pstrEnumDispName As String

            If Not pnodPropertyValues Is Nothing Then

                objPropertyValues = pnodPropertyValues.GetEnumerator

                Do While objPropertyValues.MoveNext
                    pnodPropertyVal = DirectCast(objPropertyValues.Current, XmlNode)

                    pstrEnumDispName = ""
                    If Not pnodPropertyVal.Attributes.GetNamedItem("DisplayName") Is Nothing Then
                        pstrEnumDispName = pnodPropertyVal.Attributes.GetNamedItem("DisplayName").Value
                    End If
                    Dim pstrCreationDate As String = pnodPropertyVal.Attributes.GetNamedItem("CreationDate").Value
                    Dim pstrCreationUser As String = pnodPropertyVal.Attributes.GetNamedItem("CreationUser").Value

                    Dim pstrSourceDomainUID As String = ""
                    Dim pstrInconsistentInd As String = ""
                    Dim pstrTerminationDate As String = ""
                    Dim pstrTerminationUser As String = ""

                    If Not pnodPropertyVal.Attributes.GetNamedItem("SourceDomainUID") Is Nothing Then
                        pstrSourceDomainUID = pnodPropertyVal.Attributes.GetNamedItem("SourceDomainUID").Value
                    End If

                    If Not pnodPropertyVal.Attributes.GetNamedItem("InconsistentInd") Is Nothing Then
                        pstrInconsistentInd = pnodPropertyVal.Attributes.GetNamedItem("InconsistentInd").Value
                    End If

                    If Not pnodPropertyVal.Attributes.GetNamedItem("TerminationDate") Is Nothing Then
                        pstrTerminationDate = pnodPropertyVal.Attributes.GetNamedItem("TerminationDate").Value
                    End If

                    If Not pnodPropertyVal.Attributes.GetNamedItem("TerminationUser") Is Nothing Then
                        pstrTerminationUser = pnodPropertyVal.Attributes.GetNamedItem("TerminationUser").Value
                    End If

                    pobjPropValue = New Model.PropertyVal(pobjProperty, pstrEnumDispName, pstrCreationDate, pstrCreationUser, pstrTerminationDate, pstrTerminationUser)
                    pobjPropValue.SourceDomainUID = pstrSourceDomainUID
                    pobjPropValue.InconsistentInd = pstrInconsistentInd

                    pobjProperty.SourceDomainUID = pstrSourceDomainUID

                Loop

            End If

        End Sub

#End Region


        ''' <summary>
        ''' Returns the NameOverride property of the ISPFDisplayOverride interface when internal names are not displayed and it has a value.
        ''' </summary>
        ''' <remarks></remarks>
        Public Function DispayNameOverride() As SPF.Client.Schema.Model.Property

            If Me.SPFSession.DisplayInternalNames = False Then
                Dim pobjIObjectConfig As SPF.Client.Schema.Model.IInterface = Me.Interfaces.ISPFDisplayOverride
                If Not pobjIObjectConfig Is Nothing Then
                    Dim pobjProperty As SPF.Client.Schema.Model.Property = pobjIObjectConfig.Properties.Item("NameOverride", False)
                    If Not pobjProperty Is Nothing Then
                        If Not pobjProperty.ToString = "" Then

                            Return pobjProperty

                        End If
                    End If

                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Calls the same function with the query configuration set to null
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Function GetNodeText() As String
            Return Me.GetNodeText(Nothing)
        End Function

        Public Overridable Function GetNodeText(ByVal pobjQueryConfig As SPF.Client.Configuration.SPFConfiguration) As String

            ' With descriptions shown, the base text is "Name, Description", for example "P-101,
            ' Feed pump". An empty description gives just the name.
            Dim strNodeInfo As String = ""

            If Me.SPFSession.ShowDescriptionInTreeview Then
                If Me.Description = "" Then
                    strNodeInfo = Me.Properties.Item("Name").ToDisplayString
                Else
                    strNodeInfo = Me.Properties.Item("Name").ToDisplayString & ", " & Me.Description
                End If
            Else
                strNodeInfo = Me.Properties.Item("Name").ToDisplayString
            End If


            'Default to set the node text to the string information based on the internal name.

            Try

                ' Guards against re-entry. A nested call during column formatting returns the base
                ' text without applying the column set.
                If Not mblnGettingNodeText = True Then

                    mblnGettingNodeText = True

                    ' Example with columns Type, Name, Status and Size: "Pump P-101 (Open,10)".
                    ' Items before Name are followed by a space, Name opens the bracket, and later
                    ' items are separated by commas. A class with no display column set keeps the
                    ' base text.
                    If Me.SPFSession.ClassDefDisplayColumnSets.ContainsKey(Me.ClassDefinitionUID) Then

                        Dim pstrColumnSetName As String
                        pstrColumnSetName = Me.SPFSession.ClassDefDisplayColumnSets.Item(Me.ClassDefinitionUID)

                        Dim pobjColumnHeader As ISPFColumnSet = Me.SPFSession.ColumnHeaderCollectionGroup.Item(pstrColumnSetName)

                        If Not pobjColumnHeader Is Nothing Then

                            Dim pblnFirstItem As Boolean = True
                            Dim pblnHasNameBeenPlaced As Boolean = False

                            Dim pstrNodeText As String = ""
                            Dim pobjObjectEnum As SPF.Client.Schema.Collection.IObjectEnumerator = pobjColumnHeader.GetColumnItems().GetEnumerator


                            Dim pobjColItem As ISPFColumnItem

                            Do While pobjObjectEnum.MoveNext
                                pobjColItem = CType(pobjObjectEnum.Value.Interfaces("ISPFColumnItem"), ISPFColumnItem)

                                If Not pobjColItem.SPFCIPropertyDefUID = "Name" Then
                                    'Bug resolution RAR-21360
                                    If pblnHasNameBeenPlaced And pblnFirstItem = False Then
                                        pstrNodeText &= "," & pobjColItem.GetItemForDisplay(Me, pobjQueryConfig)
                                    Else
                                        pstrNodeText &= pobjColItem.GetItemForDisplay(Me, pobjQueryConfig)

                                        If pblnHasNameBeenPlaced Then
                                            pblnFirstItem = False
                                        Else
                                            pstrNodeText &= " "
                                        End If

                                    End If
                                Else
                                    pstrNodeText &= strNodeInfo & " ("
                                    pblnHasNameBeenPlaced = True
                                End If
                            Loop

                            pstrNodeText &= ")"

                            strNodeInfo = pstrNodeText

                        End If
                    End If
                End If
            Finally
                mblnGettingNodeText = False
            End Try

            Return strNodeInfo

        End Function

        Public Overridable Function GetNode() As Xml.XmlNode Implements IHasXmlNode.GetNode
            Return Me.GetNode(False)
        End Function

        Public Overridable Function GetNode(ByVal pblnExportFromForm As Boolean) As XmlNode

            'Loop through the interfaces of this item and add each of the properties in here
            Dim pnodParent As XmlElement
            Dim pnodChild As XmlElement

            ' The node is created in the connection's shared GeneralXMLDocument, not in a new
            ' document.
            pnodParent = Me.SPFSession.SPFConnection.GeneralXMLDocument.CreateElement(Me.ClassDefinitionUID)
            Dim objInterfaces As IDictionaryEnumerator = Me.Interfaces.GetEnumerator
            Dim pobjProperty As SPF.Client.Schema.Model.Property

            Do While objInterfaces.MoveNext

                pnodChild = DirectCast(pnodParent.AppendChild(pnodParent.OwnerDocument.CreateElement(DirectCast(objInterfaces.Value, SPF.Client.Schema.Model.IInterface).InterfaceDefinitionUID)), XmlElement)

                Dim objProperties As IDictionaryEnumerator = DirectCast(objInterfaces.Value, SPF.Client.Schema.Model.IInterface).Properties.GetEnumerator

                Do While objProperties.MoveNext

                    pobjProperty = DirectCast(objProperties.Value, SPF.Client.Schema.Model.Property)

                    If Not pobjProperty.ToString Is Nothing Then
                        ' For created objects and form exports, OBID, DomainUID, OBID1, OBID2 and
                        ' LastUpdatedDate are left out. Otherwise everything except OBID1 and
                        ' OBID2 is written, so an existing object keeps its OBID and DomainUID.
                        If (Me.Status = SPF.Client.Schema.Model.ObjectStatus.Created) Or pblnExportFromForm = True Then

                            Select Case pobjProperty.PropertyDefinitionUID.ToUpper
                                Case "OBID", "DOMAINUID", "OBID1", "OBID2", "LASTUPDATEDDATE"
                                    'Do not export the OBID,DOMAINUID attributes
                                    Continue Do
                                Case Else
                                    pnodChild.SetAttribute(pobjProperty.PropertyDefinitionUID, pobjProperty.ToString)

                            End Select

                        Else

                            Select Case pobjProperty.PropertyDefinitionUID.ToUpper
                                Case "OBID1", "OBID2"
                                Case Else
                                    pnodChild.SetAttribute(pobjProperty.PropertyDefinitionUID, pobjProperty.ToString)
                            End Select
                        End If
                    End If

                Loop

            Loop

            Return pnodParent


        End Function


        Public Function GetObjectsNode() As XmlNode
            ' Each call creates a new document holding <Objects> with one <Object> carrying OBID
            ' and DomainUID.
            Dim pdocXML As New XmlDocument

            Dim pnodObjects As XmlElement = pdocXML.CreateElement("Objects")
            pdocXML.AppendChild(pnodObjects)

            pnodObjects.AppendChild(pdocXML.ImportNode(Me.GetObjectNode(), True))

            Return pnodObjects

        End Function

        Public Function GetObjectNode() As XmlNode
            Return Me.GetObjectNode("Object")

        End Function

        Public Function GetObjectNode(ByVal psrNodeName As String) As XmlNode
            Dim pdocXMl As New XmlDocument
            Dim pnodObject As XmlElement
            pnodObject = pdocXMl.CreateElement(psrNodeName)

            pnodObject.SetAttribute("OBID", Me.OBID)
            pnodObject.SetAttribute("DomainUID", Me.IObject.DomainUID)

            Return pnodObject

        End Function


        Public Function IsPropertyReadOnly(ByVal pobjProperty As SPF.Client.Schema.Model.Property,
                                           ByVal pblnIsReadonly As Boolean) As Boolean

            ' pblnIsReadonly is the default answer, and it is returned unchanged when no handler
            ' alters it.
            RaiseEvent IsGUIPropertyReadOnly(pobjProperty, pblnIsReadonly)

            Return pblnIsReadonly

        End Function

        Public Sub IfObjectOutOfDateThenRefreshIt(ByVal pobjQueryConfig As SPF.Client.Configuration.SPFConfiguration)

            ' Only objects that are not already flagged out of date are checked here. The server's
            ' LastUpdatedDate is compared with the cached one, and on a difference this object is
            ' refreshed from the reply node. The reply holds only this object, so the other complex
            ' objects are not refreshed from it.
            If Me.IsOutOfDate = False Then


                Dim pobjRequest As ServerRequest = Me.SPFSession.CreateRequest("GetObjByOBID")

                Dim pxmlDocument As New XmlDocument

                Dim pnodObject As XmlElement
                pnodObject = pxmlDocument.CreateElement("Object")
                pnodObject.SetAttribute("OBID", Me.OBID)
                pnodObject.SetAttribute("DomainUID", Me.DomainUID)

                pobjRequest.AddQueryElement(pnodObject)
                pobjRequest.Execute()

                If Not pobjRequest.HasExceptions Then

                    Dim pnodItem As XmlNode = pobjRequest.Response.SelectSingleNode("Reply/Container/*/IObject/parent::*")

                    If pnodItem Is Nothing Then
                        ' A reply without an object node raises SPFException 16482.
                        Throw New SPFException(16482)
                    End If

                    Dim pstrLastUpdatedDate As String = pnodItem.SelectSingleNode("IObject/@LastUpdatedDate").InnerText

                    If Not Object.Equals(SPFDate.CreateServer(pstrLastUpdatedDate).ServerDate, Me.LastUpdatedDate.ServerDate) Then

                        Dim pcolComplexObjects As Schema.Collection.IObjectDictionary = Me.GetComplexObjects()

                        If pcolComplexObjects.Count = 0 Then
                            'the complex object collection is not populated
                            Me.RefreshOutOfDateObject(Me, pstrLastUpdatedDate, pnodItem, pobjQueryConfig)
                        Else
                            For Each pde As DictionaryEntry In pcolComplexObjects
                                If DirectCast(pde.Value, IObject).OBID = Me.OBID Then Me.RefreshOutOfDateObject(DirectCast(pde.Value, IObject), pstrLastUpdatedDate, pnodItem, pobjQueryConfig)
                            Next
                        End If

                    End If

                End If

            End If

        End Sub

        Private Sub RefreshOutOfDateObject(ByVal pobjIObject As IObject, ByVal pstrLastUpdatedDate As String, ByVal pnodItem As XmlNode, ByVal pobjQueryConfig As SPF.Client.Configuration.SPFConfiguration)
            ' Each object is refreshed only if its own LastUpdatedDate differs from the server's,
            ' so complex objects that are already current are skipped.
            If Not Object.Equals(SPFDate.CreateServer(pstrLastUpdatedDate).ServerDate, pobjIObject.LastUpdatedDate.ServerDate) Then
                pobjIObject.Refresh(CType(pnodItem, XmlElement), pobjQueryConfig)
            End If

        End Sub


#Region "Shared Collection Functions"
        ' Given two collections of potentially linked objects
        ' determine their differences and
        ' create a difference object based on these differences.

        ''' <summary>
        ''' Given two objects compare their attributes and links to each other
        ''' Return a difference object that hangs these differences below it
        ''' </summary>
        ''' <param name="pobjOldItem"></param>
        ''' <param name="pobjNewItem"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Compare(pobjOldItem As IObject, pobjNewItem As IObject) As SPF.Common.DifferenceClasses.ObjectDifference

            If pobjOldItem Is Nothing Then
                Throw New ArgumentNullException("pobjOldItem")
            End If

            If pobjNewItem Is Nothing Then
                Throw New ArgumentNullException("pobjNewItem")
            End If

            Dim pobjState As Common.DifferenceClasses.DifferenceState

            'If the old and new items are the same object types
            ' then the comparison will proceed normally
            ' otherwise they are in conflict.

            If String.Equals(pobjOldItem.ClassDefinitionUID, pobjNewItem.ClassDefinitionUID) Then
                ' Objects of different classes are still compared property by property, but the
                ' overall state is Conflict. The result's class UID is taken from the old item.
                pobjState = Common.DifferenceClasses.DifferenceState.Unmodified
            Else
                pobjState = Common.DifferenceClasses.DifferenceState.Conflict
            End If

            'Use the old item as the source of the primary identity.

            Dim pobjObjectDifference As New SPF.Common.DifferenceClasses.ObjectDifference(pobjState, pobjOldItem.ClassDefinitionUID)

            'Interfaces are either dropped in or dropped out i.e. a new interface is added 
            ' in its entirety or removed in its entirety.

            Dim pcolCombinedStructure As Dictionary(Of String, List(Of String)) = GetCompleteObjectDefinition(pobjOldItem, pobjNewItem)

            'Run through the interface and property structure
            ' for the complete object and evaluate the differences

            Dim pstrInterfaceUID As String
            Dim pcolProperties As List(Of String)

            ' Every interface and property seen on either object gets a difference entry,
            ' including unchanged ones.
            For Each pkvpInterface In pcolCombinedStructure

                pstrInterfaceUID = pkvpInterface.Key
                pcolProperties = pkvpInterface.Value

                'Get the interfaces if they exist or return nothing
                Dim pobjOldInterface As Model.IInterface = Nothing
                If pobjOldItem.Interfaces.Contains(pstrInterfaceUID) Then
                    pobjOldInterface = pobjOldItem.Interfaces(pstrInterfaceUID)
                End If

                Dim pobjNewInterface As Model.IInterface = Nothing
                If pobjNewItem.Interfaces.Contains(pstrInterfaceUID) Then
                    pobjNewInterface = pobjNewItem.Interfaces(pstrInterfaceUID)
                End If

                'Evaluate the difference.
                Dim pobjInterfaceDifference As Common.DifferenceClasses.InterfaceDifference =
                GetInterfaceDifference(pobjOldInterface,
                                       pobjNewInterface)

                pobjObjectDifference.Interfaces.Add(pobjInterfaceDifference)

                'Now iterate through each property collection for the item
                Dim pobjOldProperty As Model.Property
                Dim pobjNewProperty As Model.Property
                Dim pobjPropertyDifference As Common.DifferenceClasses.PropertyDifference
                Dim pstrPropertyDefinitionUID As String

                For Each pstrPropertyDefinitionUID In pcolProperties

                    'Start with null properties then get the properties
                    'if they exist
                    pobjOldProperty = Nothing
                    If Not pobjOldInterface Is Nothing AndAlso pobjOldInterface.Properties.Contains(pstrPropertyDefinitionUID) Then
                        pobjOldProperty = pobjOldInterface.Properties(pstrPropertyDefinitionUID)
                    End If

                    pobjNewProperty = Nothing
                    If Not pobjNewInterface Is Nothing AndAlso pobjNewInterface.Properties.Contains(pstrPropertyDefinitionUID) Then
                        pobjNewProperty = pobjNewInterface.Properties(pstrPropertyDefinitionUID)
                    End If

                    pobjPropertyDifference = GetPropertyDifference(pobjOldProperty, pobjNewProperty)

                    'Add the translation of the property difference
                    'into the interface difference
                    pobjInterfaceDifference.Properties.Add(pobjPropertyDifference)

                Next

            Next

            Return pobjObjectDifference

        End Function

        ''' <summary>
        ''' Creates a set of interface and property names that exist for both objects
        ''' base on the dictionary structure provided
        ''' </summary>
        ''' <param name="pobjOldItem"></param>
        ''' <param name="pobjNewItem"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function GetCompleteObjectDefinition(pobjOldItem As IObject, pobjNewItem As IObject) As Dictionary(Of String, List(Of String))

            Dim pdictCompleteDefinition As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))

            ' The old item is read first, so its interfaces and properties lead the result order,
            ' followed by those present only on the new item.
            OnGetCompleteObjectDefinition(pobjOldItem, pdictCompleteDefinition)
            OnGetCompleteObjectDefinition(pobjNewItem, pdictCompleteDefinition)

            Return pdictCompleteDefinition

        End Function


        Private Shared Sub OnGetCompleteObjectDefinition(pobjSubject As IObject,
                                                           ByRef pcolCompleteStructure As Dictionary(Of String, List(Of String)))
            Dim pcolProperties As List(Of String)
            For Each pobjIDef As Model.IInterface In pobjSubject.Interfaces
                If Not pcolCompleteStructure.ContainsKey(pobjIDef.InterfaceDefinitionUID) Then
                    pcolProperties = New List(Of String)
                    pcolCompleteStructure.Add(pobjIDef.InterfaceDefinitionUID, pcolProperties)
                Else
                    pcolProperties = pcolCompleteStructure.Item(pobjIDef.InterfaceDefinitionUID)
                End If

                For Each pobjProperty As Model.Property In pobjIDef.Properties
                    If Not pcolProperties.Contains(pobjProperty.PropertyDefinitionUID) Then
                        pcolProperties.Add(pobjProperty.PropertyDefinitionUID)
                    End If
                Next

            Next
        End Sub

        Private Shared Function GetInterfaceDifference(ByVal pobjOldInterface As Model.IInterface,
                                                 ByVal pobjNewInterface As Model.IInterface) _
                                                 As Common.DifferenceClasses.InterfaceDifference


            Dim pstrInterfaceDefinitionUID As String = Nothing
            If Not pobjOldInterface Is Nothing Then
                pstrInterfaceDefinitionUID = pobjOldInterface.InterfaceDefinitionUID
            Else
                If Not pobjNewInterface Is Nothing Then
                    pstrInterfaceDefinitionUID = pobjNewInterface.InterfaceDefinitionUID
                End If
            End If

            Dim pobjInterfaceState As Common.DifferenceClasses.DifferenceState

            ' Interfaces are added or removed whole. From Compare, both are never Nothing, because
            ' every key comes from one of the two objects.
            If Not pobjOldInterface Is Nothing AndAlso Not pobjNewInterface Is Nothing Then

                pobjInterfaceState = Common.DifferenceClasses.DifferenceState.Unmodified

            ElseIf pobjOldInterface Is Nothing AndAlso Not pobjNewInterface Is Nothing Then

                pobjInterfaceState = Common.DifferenceClasses.DifferenceState.Adding

            ElseIf Not pobjOldInterface Is Nothing AndAlso pobjNewInterface Is Nothing Then

                pobjInterfaceState = Common.DifferenceClasses.DifferenceState.Removing

            Else

                Throw New Exception("Both interfaces to compare were null")
            End If

            Return New Common.DifferenceClasses.InterfaceDifference(pobjInterfaceState, pstrInterfaceDefinitionUID)

        End Function

        Private Shared Function GetPropertyDifference(ByVal pobjOldProperty As Model.Property,
                                                      ByVal pobjNewProperty As Model.Property) _
                                                      As Common.DifferenceClasses.PropertyDifference

            Dim pstrPropertyDefinitionUID As String = Nothing

            If Not pobjOldProperty Is Nothing Then
                pstrPropertyDefinitionUID = pobjOldProperty.PropertyDefinitionUID
            Else
                If Not pobjNewProperty Is Nothing Then
                    pstrPropertyDefinitionUID = pobjNewProperty.PropertyDefinitionUID
                End If
            End If

            'Get the strings
            Dim pstrOldValue As String = Nothing
            If Not pobjOldProperty Is Nothing Then
                pstrOldValue = pobjOldProperty.DisplayValue
            End If

            Dim pstrNewValue As String = Nothing
            If Not pobjNewProperty Is Nothing Then
                pstrNewValue = pobjNewProperty.DisplayValue
            End If


            'Get both strings and evaluate

            Dim pobjPropertyState As Common.DifferenceClasses.DifferenceState

            ' Empty and Nothing are treated alike. Examples: ""/"" is Unmodified, ""/"5" is
            ' Adding, "5"/"" is Removing and "5"/"6" is Conflict.
            If String.IsNullOrEmpty(pstrOldValue) AndAlso
                String.IsNullOrEmpty(pstrNewValue) Then
                pobjPropertyState = Common.DifferenceClasses.DifferenceState.Unmodified
            ElseIf String.IsNullOrEmpty(pstrOldValue) AndAlso
                Not String.IsNullOrEmpty(pstrNewValue) Then
                pobjPropertyState = Common.DifferenceClasses.DifferenceState.Adding
            ElseIf Not String.IsNullOrEmpty(pstrOldValue) AndAlso
                String.IsNullOrEmpty(pstrNewValue) Then
                pobjPropertyState = Common.DifferenceClasses.DifferenceState.Removing
            Else
                ' The comparison is ordinal and case-sensitive, so "a" against "A" is a Conflict.
                If String.Equals(pstrOldValue, pstrNewValue) Then
                    pobjPropertyState = Common.DifferenceClasses.DifferenceState.Unmodified
                Else
                    pobjPropertyState = Common.DifferenceClasses.DifferenceState.Conflict
                End If
            End If

            Return New Common.DifferenceClasses.PropertyDifference(pobjPropertyState,
                                                                   pstrPropertyDefinitionUID,
                                                                   pstrOldValue,
                                                                   pstrNewValue)

        End Function

#End Region

#End Region
        Public Sub WriteRelsForObject()
            Me.WriteRelsForObject("")
        End Sub

        Public Sub WriteRelsForObject(ByVal pstrPrefix As String)
            ' Debug.Print writes only in builds where DEBUG is defined. Only End 1 relationships
            ' are listed.
            Dim pstrMessage As String = pstrPrefix & " Obj: " & Me.ClassDefinitionUID & " " & Me.Name & " container set "
            If Me.Container Is Nothing Then
                pstrMessage &= " false "
            Else
                pstrMessage &= " true "
            End If

            Debug.Print(pstrMessage)
            Dim pobjRelObject As IObject
            Dim pstrDisplayString As String
            Dim pobjRel As IRel
            For Each pobjRelObject In Me.GetEnd1Relationships
                pobjRel = CType(pobjRelObject.Interfaces("IRel"), IRel)

                pstrDisplayString = "    Rel: " & pobjRel.DefUID & " UID: " & pobjRel.IObject.UID & " UID1: " & pobjRel.UID1 & " UID2: " & pobjRel.UID2 & " OBID: " & pobjRel.IObject.OBID
                If pobjRelObject.Interfaces.Contains("ISPFMergableItem") Then
                    pstrDisplayString = pstrDisplayString & " SPFMergeStatus: " & pobjRelObject.Interfaces("ISPFMergableItem").Properties("SPFMergeStatus").ToDisplayString
                End If

                Debug.Print(pstrDisplayString)

            Next
        End Sub

        Public Sub WriteRelsForRel()
            Dim pobjRel As IRel = CType(Me.Interfaces("IRel"), IRel)

            Dim pobjEnd1 As IObject = pobjRel.GetEnd1

            If Not pobjEnd1 Is Nothing Then
                pobjEnd1.WriteRelsForObject("End1 for relUID " & Me.UID & " DefUID: " & pobjRel.DefUID)
            End If

        End Sub


        ''' <summary>
        ''' An IAttribute object representing the ClassDefinitionUID.
        ''' </summary> 
        Private Class ClassDefinitionUIDAttribute
            Implements SmartComponentModel.ISmartAttribute

#Region "Declarations"

            Private mstrClassDefinitionUID As String

#End Region

#Region "Constructors"

            ''' <summary>
            ''' Initializes a new instance of the <see cref="ClassDefinitionUIDAttribute" /> class.
            ''' </summary>
            ''' <param name="pstrClassDefinitionUID">The class definition UID to wrap.</param> 
            Public Sub New(pstrClassDefinitionUID As String)

                mstrClassDefinitionUID = pstrClassDefinitionUID

            End Sub

#End Region

#Region "Interface Implementations"

            ''' <summary>
            ''' Gets or sets the back color.
            ''' </summary>
            ''' <value>The back color.</value>
            Public Property BackColor() As System.Drawing.Color Implements SmartComponentModel.ISmartAttribute.BackColor
                Get
                    Return System.Drawing.Color.White
                End Get
                Set(value As System.Drawing.Color)

                End Set
            End Property

            ''' <summary>
            ''' Gets the display name.
            ''' </summary>
            ''' <value>The display name.</value>
            Public ReadOnly Property DisplayName() As String Implements SmartComponentModel.ISmartAttribute.DisplayName
                Get
                    Return "ClassDefinitionUID"
                End Get
            End Property

            Public Property DisplayValue() As String Implements SmartComponentModel.ISmartAttribute.DisplayValue
                Get
                    Return Me.mstrClassDefinitionUID
                End Get
                Set(value As String)

                End Set
            End Property

            ''' <summary>
            ''' Gets the enumerated list.
            ''' </summary>
            ''' <value>The enumerated list.</value>
            Public Function GetEnumeratedList() As SmartComponentModel.ISmartComponentCollection Implements SmartComponentModel.ISmartAttribute.GetEnumeratedList
                Return Nothing
            End Function

            ''' <summary>
            ''' Gets or sets a value indicating whether this instance is hidden.
            ''' </summary>
            ''' <value><c>true</c> if this instance is hidden; otherwise, <c>false</c>.</value>
            Public Property IsHidden() As Boolean Implements SmartComponentModel.ISmartAttribute.IsHidden
                Get
                    Return False
                End Get
                Set(value As Boolean)

                End Set
            End Property

            ''' <summary>
            ''' Gets or sets a value indicating whether this instance is read only.
            ''' </summary>
            ''' <value><c>true</c> if this instance is read only; otherwise, <c>false</c>.</value>
            Public Property IsReadOnly() As Boolean Implements SmartComponentModel.ISmartAttribute.IsReadOnly
                Get
                    Return True
                End Get
                Set(value As Boolean)

                End Set
            End Property

            ''' <summary>
            ''' Gets the name of the of the attribute.
            ''' </summary>
            ''' <value>The name.</value>
            Public ReadOnly Property Name() As String Implements SmartComponentModel.ISmartAttribute.Name
                Get
                    Return "ClassDefinitionUID"
                End Get
            End Property

            ''' <summary>
            ''' Gets the parent for the attribute.
            ''' </summary>
            ''' <value>The parent.</value>
            Public ReadOnly Property Parent() As SmartComponentModel.ISmartComponent Implements SmartComponentModel.ISmartAttribute.Parent
                Get
                    Return Nothing
                End Get
            End Property

            ''' <summary>
            ''' Gets the type.
            ''' </summary>
            ''' <value>The type.</value>
            Public ReadOnly Property Type() As SmartComponentModel.SmartAttributeTypes Implements SmartComponentModel.ISmartAttribute.Type
                Get
                    Return SmartComponentModel.SmartAttributeTypes.Discrete
                End Get
            End Property

            ''' <summary>
            ''' Gets or sets the value.
            ''' </summary>
            ''' <value>The value.</value>
            Public Property Value() As Object Implements SmartComponentModel.ISmartAttribute.Value
                Get
                    Return Me.mstrClassDefinitionUID
                End Get
                Set(value As Object)

                End Set
            End Property

            ''' <summary>
            ''' Compares the current instance with another object of the same type and returns an integer that indicates whether the current instance precedes, follows, or occurs in the same position in the sort order as the other object.
            ''' </summary>
            ''' <param name="obj">An object to compare with this instance.</param>
            ''' <returns>A 32-bit signed integer that indicates whether this instance precedes, follows, or appears in the same position in the sort order as the <paramref name="obj" /> parameter.</returns>
            Public Function CompareTo(obj As Object) As Integer Implements SmartComponentModel.ISmartAttribute.CompareTo

                ' obj must be an ISmartAttribute with a Value that is not Nothing. String.Compare
                ' here uses the current culture.
                Return String.Compare(Me.mstrClassDefinitionUID, CType(obj, SmartComponentModel.ISmartAttribute).Value.ToString())

            End Function

#End Region

        End Class

        ''' <summary>
        ''' Holds an override result: whether one applies, and its name, which is "" when none was
        ''' given.
        ''' </summary>
        Public Class DisplayOverrideReturn

#Region "Declarations"

            Private mblnHasOverride As Boolean
            Private mstrName As String

#End Region

#Region "Public Properties"

            Public ReadOnly Property IsOverridden() As Boolean
                Get
                    Return Me.mblnHasOverride
                End Get
            End Property

            Public ReadOnly Property Name() As String
                Get
                    Return Me.mstrName
                End Get
            End Property

#End Region

            Public Sub New(ByVal pblnHasOverride As Boolean)
                Me.New(pblnHasOverride, "")
            End Sub

            Public Sub New(ByVal pblnHasOverride As Boolean, ByVal pstrName As String)
                Me.mblnHasOverride = pblnHasOverride
                Me.mstrName = pstrName
            End Sub

        End Class

    End Class

End Namespace
