Imports System.Xml
Imports SPF.Client.Schema.Model
Namespace Schema.Interface

    '''<summary>
    ''' ISPFListEditControl Behaviour
    '''</summary>
    Public Class ISPFListEditControl
        Inherits InterfaceBase

        Public Sub New(pobjParent As ClassBase)
            MyBase.New("ISPFListEditControl", pobjParent)
        End Sub


        ''' <summary>
        ''' InitializeProperties
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub OnInitialiseProperties()
            ' Only SPFColSetToDisplayRelatedItems is added here. The other properties of this
            ' class are read by name without being added in this method.
            Properties.Add("SPFColSetToDisplayRelatedItems", ScopedByTypes.String, True, True)
        End Sub


        ''' <summary>
        ''' ISPFListEditControl.SPFPathDefnToRelatedItems
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFPathDefnToRelatedItems As String
            Get
                Return GetPropertyDisplayString("SPFPathDefnToRelatedItems")
            End Get
            Set(value As String)
                Properties("SPFPathDefnToRelatedItems").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' ISPFListEditControl.SPFColSetToDisplayRelatedItems
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFColSetToDisplayRelatedItems As String
            Get
                Return GetPropertyDisplayString("SPFColSetToDisplayRelatedItems")
            End Get
            Set(value As String)
                Properties("SPFColSetToDisplayRelatedItems").SetValue(value)
            End Set
        End Property


        ''' <summary>
        ''' ISPFListEditControl.SPFTitleForDisplayingRelatedItems
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFTitleForDisplayingRelatedItems As String
            Get
                Return GetPropertyDisplayString("SPFTitleForDisplayingRelatedItems")
            End Get
            Set(value As String)
                Properties("SPFTitleForDisplayingRelatedItems").SetValue(value)
            End Set
        End Property


        ''' <summary>
        ''' ISPFListEditControl.SPFClassDefForNewRelatedItems
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFClassDefForNewRelatedItems As String
            Get
                Return GetPropertyDisplayString("SPFClassDefForNewRelatedItems")
            End Get
            Set(value As String)
                Properties("SPFClassDefForNewRelatedItems").SetValue(value)
            End Set
        End Property


        ''' <summary>
        ''' ISPFListEditControl.SPFDeleteActionForRelatedItems
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFDeleteActionForRelatedItems As String
            Get
                Return GetPropertyDisplayString("SPFDeleteActionForRelatedItems")
            End Get
            Set(value As String)
                Properties("SPFDeleteActionForRelatedItems").SetValue(value)
            End Set
        End Property
        ''' <summary>
        ''' This generates the method to be used for launching the new items to be created in the relationship defined by the SPFPathDefnToRelatedItems
        ''' It ushers  the incoming iObject.ObjectClass.Primary Interface definitions UID as following 
        ''' Ex: Assume incoming iObject is of class SPFGlobalOrganization and interface ISPFObject
        ''' then the generated method will have the ISPFObject returned as an end1 of the SPFInterfaceDefMethod Relationship with ISPFMethod 
        ''' So when the method is launched from a button(Selectmethod) on the ListEditControl the launchUID will be the uID of ISPFObject 
        ''' NOTE: THis assumes the primary interface doesnt have to be SPFFileComposition. Like the justification or DCR can have any interface and 
        ''' there is a method maintained for the primary
        ''' </summary>
        ''' <param name="pobjItem"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GenerateDynamicMethod(ByVal pobjItem As IObject) As ISPFMethod
            ' All four preconditions are checked before the container is built, so a failure
            ' creates no objects.
            If pobjItem Is Nothing Then Throw New ArgumentException("Item passed in is nothing")
            If String.IsNullOrEmpty(Me.SPFTitleForDisplayingRelatedItems) Then Throw New ArgumentException("SPFTitleForDisplayingRelatedItems is empty")
            If String.IsNullOrEmpty(Me.SPFClassDefForNewRelatedItems) Then Throw New ArgumentException("SPFClassDefForNewRelatedItems is empty")
            If String.IsNullOrEmpty(Me.SPFDeleteActionForRelatedItems) Then Throw New ArgumentException("SPFDeleteActionForRelatedItems is empty")

            Dim lobjContainer As New Collection.ContainerObjectDictionary(Me.IObject.SPFSession)
            ' The client API object always gets the fixed name and UID "ListEditContextMenu".
            Dim lobjClientAPI As IObject = lobjContainer.CreateObject("SPFClientAPI", "ListEditContextMenu", "ListEditContextMenu")
            Dim lobjISPFClientAPI As IInterface = lobjClientAPI.Interfaces("ISPFClientAPI")
            ' The OBID and UID are this control's own values with "DYN" appended. For example, UID
            ' "X1" gives "X1DYN". Repeated calls for the same control produce the same
            ' identifiers.
            Dim lobjMethodDynamic As IObject = lobjContainer.CreateObject("SPFMethod", Me.IObject.OBID + "DYN", Me.IObject.UID + "DYN")
            Dim lobjISPFMEthodDynamic As IInterface = lobjMethodDynamic.Interfaces("ISPFMethod")

            ' The arguments are filled in a fixed order: 1 title, 2 class definition, 3 delete
            ' action. Argument 4 is a fixed literal.
            lobjISPFMEthodDynamic.Properties("SPFArgument1").SetValue(Me.SPFTitleForDisplayingRelatedItems)
            lobjISPFMEthodDynamic.Properties("SPFArgument2").SetValue(Me.SPFClassDefForNewRelatedItems)
            lobjISPFMEthodDynamic.Properties("SPFArgument3").SetValue(Me.SPFDeleteActionForRelatedItems)
            lobjISPFMEthodDynamic.Properties("SPFArgument4").SetValue("Arbitary")
            Dim lobjrelClientAPIMEthods As IRel = lobjContainer.CreateRel("SPFClientAPIMethods", lobjClientAPI, lobjMethodDynamic)

            ' The primary interface comes from the passed item's class definition in the client
            ' schema, not from this control.
            Dim lstrClassDefUID As String = pobjItem.ClassDefinitionUID
            Dim lobjClassDefinition As IClassDef = Me.IObject.SPFSession.ClientSchema.Item(lstrClassDefUID)
            Dim lobjInterfaceDef As IObject = lobjClassDefinition.GetPrimaryInterfaceDef()
            If lobjInterfaceDef Is Nothing Then Throw New ArgumentException("Cant find the primary interface")
            Dim lobjRelInterfaceMethod As IRel = lobjContainer.CreateRel("SPFInterfaceDefMethod", lobjInterfaceDef, lobjMethodDynamic)
            lobjRelInterfaceMethod.SetRelationships(lobjInterfaceDef, lobjMethodDynamic)

            ' The caller gets the ISPFMethod interface of the new method object, not the client
            ' API object.
            Return lobjMethodDynamic.Interfaces("ISPFMethod")
        End Function


        ''' <summary>
        ''' This will return the columnset to be used as defined in the ListEditControl. This uses the objectDictionary to load the properties which inturn loads the additional levels like objectprops
        ''' nad colitems
        ''' The columnset is not persisted via schema
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GenerateColumnSetFromSnapshotOnProperty() As ISPFColumnSet
            ' The stored property text must be an XML snapshot of a container holding an
            ' SPFColumnSet.
            If String.IsNullOrEmpty(Me.SPFColSetToDisplayRelatedItems) Then Throw New ArgumentException("SPFColSetToDisplayRelatedItems is empty")
            Dim lobjColumnSet As IObject = Nothing
            Dim lobjxmlDom As XmlDocument = New XmlDocument()
            ' With no resolver, loading fetches no external DTDs or entities referenced by the
            ' stored text.
            lobjxmlDom.XmlResolver = Nothing
            lobjxmlDom.LoadXml(Me.SPFColSetToDisplayRelatedItems)
            Dim lobjContainerDict As New Collection.ContainerObjectDictionary(Me.IObject.SPFSession)
            ' Only FirstChild is passed on. The text must therefore begin with the container
            ' element, because a leading XML declaration or comment would be passed in its place.
            Dim lobjItems As Collection.IObjectDictionary = lobjContainerDict.InstantiateContainer(lobjxmlDom.FirstChild)
            ' An empty container raises SPFException 6083. A container without an SPFColumnSet
            ' returns Nothing instead.
            If lobjItems.Count = 0 Then Throw New SPFException(6083)
            lobjColumnSet = lobjItems.Item(SPF.Client.Schema.Collection.QueryTypes.ClassDefinitionUID, "SPFColumnSet")
            If lobjColumnSet Is Nothing Then Return Nothing
            Return lobjColumnSet.Interfaces("ISPFColumnSet")
        End Function

    End Class
End Namespace
