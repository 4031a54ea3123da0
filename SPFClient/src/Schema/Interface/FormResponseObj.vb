Imports SPF.Client.Administration
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model

namespace Schema.Interface

''' <summary>
''' Holds the computed definition of a form, the source complex objects (InstanceInBoundStructure)
''' and containers that links InstanceInBoundStructure items to the computed form structure. 
''' </summary>
''' <remarks></remarks>
Public Class FormResponseObj
    Private mobjSourceComplexObjs As IObjectDictionary
    Private mobjClassDef As IObject
    Private mobjPrimaryInterface As IObject
    Private mobjClassifiedRelDef As IObject
    Private mstrClassifiedClassDef As String
    Private mobjRelatedRelDef As IObject
    Private mstrComplexGraph As String = ""
    Private mobjContainer As StructuredObjectCollection
    Private mblnDisplayENSCount As Boolean
    Private mblnDisplayENSStartSequence As Boolean
    Private mobjReClassifyObjs As IObjectDictionary
    Private mstrTitle As String = String.Empty

    Public Sub New(ByVal pobjSPFSession As SPFSession, ByVal pdomResponse As Xml.XmlDocument)
        Dim lcolObjectDic As IObjectDictionary
        Dim lobjStructObj As StructuredObject
        Dim lstrProp As String
        Dim lobjPropEnum As IDictionaryEnumerator
        Dim lobjTitleNode As Xml.XmlNode

        ' Must run before any objects are instantiated, so the common scoped-bys are already
        ' cached rather than fetched one by one during instantiation.
        CacheMinimumScopedBys(pobjSPFSession)

        ' The reply must contain /Reply/Container. Without it SelectSingleNode returns Nothing and
        ' reading ChildNodes throws NullReferenceException.
        lcolObjectDic = pobjSPFSession.InstantiateObjectsInToContainer(pdomResponse.SelectSingleNode("/Reply/Container").ChildNodes)

        ' When no objects are produced, every member keeps its initial value. Container and the
        ' object members stay Nothing, ComplexGraph and FormTitle stay empty, and both flags stay
        ' False.
        If lcolObjectDic IsNot Nothing Then
            mobjContainer = lcolObjectDic.GetStructure

            ' ComplexObjects is optional; without it SourceComplexObjects stays Nothing.
            If pdomResponse.SelectSingleNode("/Reply/ComplexObjects") IsNot Nothing Then
                mobjSourceComplexObjs = pobjSPFSession.InstantiateObjectsInToContainer(pdomResponse.SelectSingleNode("/Reply/ComplexObjects").ChildNodes)
            End If

            ' Each structured object is identified by the property keys it carries. If several
            ' objects carry the same key, the last one seen wins.
            For Each lobjStructObj In mobjContainer
                lobjPropEnum = lobjStructObj.Properties.GetEnumerator
                While lobjPropEnum.MoveNext
                    lstrProp = CStr(lobjPropEnum.Key)
                    Select Case lstrProp
                        Case "ClassDef"
                            mobjClassDef = lobjStructObj.IObject
                        Case "PrimaryInterface"
                            mobjPrimaryInterface = lobjStructObj.IObject
                        Case "ClassifiedRelDef"
                            mobjClassifiedRelDef = lobjStructObj.IObject
                        Case "ClassifiedClassDef"
                            ' This case and ComplexGraph take the property's own value; the other
                            ' keys take the structured object itself.
                            mstrClassifiedClassDef = CStr(lobjPropEnum.Value)
                        Case "RelatedRelDef"
                            mobjRelatedRelDef = lobjStructObj.IObject
                        Case "ComplexGraph"
                            mstrComplexGraph = CStr(lobjPropEnum.Value)
                        Case "DisplayENSCount"
                            ' Boolean.Parse accepts only True or False, ignoring case and
                            ' surrounding white space. Any other text, including empty, throws
                            ' FormatException.
                            mblnDisplayENSCount = Boolean.Parse(CStr(lobjPropEnum.Value))
                        Case "DisplayENSStartSequence"
                            mblnDisplayENSStartSequence = Boolean.Parse(CStr(lobjPropEnum.Value))
                    End Select
                End While
            Next

            ' ReClassifyObjects is optional; without it ReClassifyObjs stays Nothing.
            If pdomResponse.SelectSingleNode("/Reply/ReClassifyObjects") IsNot Nothing Then
                mobjReClassifyObjs = pobjSPFSession.InstantiateObjectsInToContainer(pdomResponse.SelectSingleNode("/Reply/ReClassifyObjects").ChildNodes)
            End If

            ' FormTitle is optional; the title stays an empty string when the node is absent.
            lobjTitleNode = pdomResponse.SelectSingleNode("/Reply/FormTitle")
            If lobjTitleNode IsNot Nothing Then
                mstrTitle = lobjTitleNode.InnerText
            End If
        End If
    End Sub
    ''' <summary>
    ''' Gets the container.
    ''' </summary>
    ''' <value>The container.</value>
    ''' <returns>StructuredObjectCollection.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Container() As StructuredObjectCollection
        Get
            Return mobjContainer
        End Get
    End Property
    ''' <summary>
    ''' Gets the source complex objects.
    ''' </summary>
    ''' <value>The source complex objects.</value>
    ''' <returns>IObjectDictionary.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SourceComplexObjects() As IObjectDictionary
        Get
            Return mobjSourceComplexObjs
        End Get
    End Property
    ''' <summary>
    ''' Gets the class definition.
    ''' </summary>
    ''' <value>The class def.</value>
    ''' <returns>IObject.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ClassDef() As IObject
        Get
            Return mobjClassDef
        End Get
    End Property
    ''' <summary>
    ''' Gets the primary interface.
    ''' </summary>
    ''' <value>The primary interface.</value>
    ''' <returns>IObject.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PrimaryInterface() As IObject
        Get
            Return mobjPrimaryInterface
        End Get
    End Property
    ''' <summary>
    ''' Gets the classified relationship definition.
    ''' </summary>
    ''' <value>The classified rel def.</value>
    ''' <returns>IObject.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ClassifiedRelDef() As IObject
        Get
            Return mobjClassifiedRelDef
        End Get
    End Property
    ''' <summary>
    ''' Gets the classified class definition.
    ''' </summary>
    ''' <value>The classified class def.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ClassifiedClassDef() As String
        Get
            Return mstrClassifiedClassDef
        End Get
    End Property
    ''' <summary>
    ''' Gets the related relationship definition.
    ''' </summary>
    ''' <value>The related rel def.</value>
    ''' <returns>IObject.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RelatedRelDef() As IObject
        Get
            Return mobjRelatedRelDef
        End Get
    End Property
    ''' <summary>
    ''' Gets the complex graph.
    ''' </summary>
    ''' <value>The complex graph.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ComplexGraph() As String
        Get
            Return mstrComplexGraph
        End Get
    End Property
    ''' <summary>
    ''' Gets a value indicating whether [display ens count].
    ''' </summary>
    ''' <value><c>true</c> if [display ens count]; otherwise, <c>false</c>.</value>
    ''' <returns><c>true</c> if [display ens count]; otherwise, <c>false</c>.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayENSCount() As Boolean
        Get
            Return mblnDisplayENSCount
        End Get
    End Property
    ''' <summary>
    ''' Gets a value indicating whether [display ens start sequence].
    ''' </summary>
    ''' <value><c>true</c> if [display ens start sequence]; otherwise, <c>false</c>.</value>
    ''' <returns><c>true</c> if [display ens start sequence]; otherwise, <c>false</c>.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayENSStartSequence() As Boolean
        Get
            Return mblnDisplayENSStartSequence
        End Get
    End Property
    ''' <summary>
    ''' Gets the re classify objs.
    ''' </summary>
    ''' <value>The re classify objs.</value>
    ''' <returns>IObjectDictionary.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ReClassifyObjs() As IObjectDictionary
        Get
            Return mobjReClassifyObjs
        End Get
    End Property
    ''' <summary>
    ''' Gets the title from the designer for this form.
    ''' </summary>
    ''' <value>The form title.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FormTitle() As String
        Get
            Return mstrTitle
        End Get
    End Property

    Private Sub CacheMinimumScopedBys(ByVal pobjSPFSession As SPFSession)
        Dim llstScopedBys As New List(Of String)

        ' Make sure all those scopedbys are in the cache so we don't need to call for each enum we use
        ' List should only include enums/iobjects that are common and would always be used
        llstScopedBys.Add("ISPFSectionDisplayItem")
        llstScopedBys.Add("IInterfaceRole")
        llstScopedBys.Add("IInterfaceDef")
        llstScopedBys.Add("IPropCategory")
        llstScopedBys.Add("IEnumMetadata")
        llstScopedBys.Add("IPropertyDef")
        llstScopedBys.Add("IPropertyDefExt")
        llstScopedBys.Add("IMappableProperty")
        llstScopedBys.Add("ISPFEdgeDefExt")
        llstScopedBys.Add("ISPFRevisionScheme")
        llstScopedBys.Add("IInterfaceDefExt")
        llstScopedBys.Add("IMappableClass")
        llstScopedBys.Add("IYMDType")
        llstScopedBys.Add("IEnumListLevelType")
        llstScopedBys.Add("IStringType")
        llstScopedBys.Add("IDateTimeType")
        llstScopedBys.Add("IUoMListType")
        llstScopedBys.Add("IBooleanType")
        llstScopedBys.Add("IDoubleType")
        llstScopedBys.Add("IIntType")
        llstScopedBys.Add("IEventDef")
        llstScopedBys.Add("INotificationEventDef")

        ' One call covers the whole list instead of one lookup per enum.
        pobjSPFSession.OnEnsureWeHaveScopedByForItems(llstScopedBys)

    End Sub

End Class
end namespace
