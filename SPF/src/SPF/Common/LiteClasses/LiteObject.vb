' Models a lightweight object or relationship record: identity strings, the two ends of a
' relationship, and a two-level concurrent map from interface def UID to property def UID to
' value, all serializable by DataContractSerializer under the member names given. Property writes
' go through AddOrUpdateProperty, which creates per-interface dictionaries on demand and accepts a
' Nothing placeholder left by AddInterface; reads go through GetProperty or TryGetProperty. ToXML
' renders the object as an element named after its class def with one child element per interface,
' and ToXMLForRel builds on that output to add an IRel element describing the relationship ends.
' LiteObjectCollection holds relationships keyed by UID and resolves the far end relative to a
' parent UID; DefaultConfigs and ItemsAndRelations are plain serializable containers of these
' records.
Imports System.Runtime.Serialization

Namespace SPF.Common.LiteClasses

    ''' <summary>
    ''' Only fields marked DataMember are serialized, under the names given; the relationships
    ''' collection and the shared exclusion set are not. DataContractSerializer does not run
    ''' constructors, so a deserialized object can have an unset dictionary, which the lazy getters
    ''' below cover.
    ''' </summary>
    <DataContract(Namespace:="")> _
    Public Class LiteObject

#Region "Fields"

        <DataMember(Name:="ClassDef")> _
        Private mstrClassDefUID As String

        <DataMember(Name:="OBID")> _
        Private mstrOBID As String

        <DataMember(Name:="UID")> _
        Private mstrUID As String

        <DataMember(Name:="DomainUID")>
        Private mstrDomainUID As String

        <DataMember(Name:="DefUID")>
        Private mstrDefUID As String

        <DataMember(Name:="UID1")>
        Private mstrUID1 As String

        <DataMember(Name:="UID2")>
        Private mstrUID2 As String

        <DataMember(Name:="DomainUID1")>
        Private mstrDomainUID1 As String

        <DataMember(Name:="DomainUID2")>
        Private mstrDomainUID2 As String

        <DataMember(Name:="Name")>
        Private mstrName As String

        <DataMember(Name:="ContainerID")> _
        Private mstrContainerID As String

        <DataMember(Name:="OrderValue")>
        Private mstrOrderValue As String

        <DataMember(Name:="IsRequired")>
        Private mstrIsRequired As String

        <DataMember(Name:="Description")> _
        Private mstrDesc As String

        <DataMember(Name:="DN")> _
        Private mstrDisplayName As String

        <DataMember(Name:="Config")>
        Private mstrConfig As String

        ''' <summary>
        ''' The outer key is an interface def UID and the inner key a property def UID; an inner
        ''' value may be Nothing when the interface was registered through AddInterface without
        ''' properties.
        ''' </summary>
        <DataMember(Name:="InterfaceAndProperties")>
        Private mobjIDefProps As CustomConcurrentDictionary(Of String, CustomConcurrentDictionary(Of String, String))

        ''' <summary>
        ''' Built on first use by RelatedItems and never serialized.
        ''' </summary>
        Private mobjRels As LiteObjectCollection

        ''' <summary>
        ''' Class defs that get no ISchemaObj element in ToXML even when their DomainUID is SCHEMA.
        ''' </summary>
        Private Shared mcolIsExcludedSchemaDomainClassDef As New HashSet(Of String) From {"MappingToSPFMapFunction", "Tool", "ToolSchema", "SPFMapFunctionDef"}

#End Region

#Region "Constructors"

        ''' <summary>
        ''' All three identifiers must be non-empty; every other field starts as Nothing and is
        ''' filled by the property setters.
        ''' </summary>
        Public Sub New(ByVal pstrOBID As String, ByVal pstrUID As String, ByVal pstrClassDefUID As String)

            If String.IsNullOrEmpty(pstrOBID) Then Throw New ArgumentException("OBID is empty")
            If String.IsNullOrEmpty(pstrUID) Then Throw New ArgumentException("UID is empty")
            If String.IsNullOrEmpty(pstrClassDefUID) Then Throw New ArgumentException("ClassDef is empty")

            Me.ClassDefUID = pstrClassDefUID
            Me.OBID = pstrOBID
            Me.UID = pstrUID

        End Sub

#End Region

#Region "Properties"

        Public Property ClassDefUID As String
            Get
                Return mstrClassDefUID
            End Get
            Set(ByVal value As String)
                mstrClassDefUID = value
            End Set
        End Property

        ''' <summary>
        ''' Created on first read so that callers, including those working with a deserialized
        ''' object, never get Nothing from this property.
        ''' </summary>
        Public ReadOnly Property InterfaceAndProperties As CustomConcurrentDictionary(Of String, CustomConcurrentDictionary(Of String, String))
            Get
                If IsNothing(mobjIDefProps) Then mobjIDefProps = New CustomConcurrentDictionary(Of String, CustomConcurrentDictionary(Of String, String))

                Return mobjIDefProps
            End Get
        End Property

        Public Property OBID As String
            Get
                Return mstrOBID
            End Get
            Set(ByVal value As String)
                mstrOBID = value
            End Set
        End Property

        Public Property UID As String
            Get
                Return mstrUID
            End Get
            Set(ByVal value As String)
                mstrUID = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return mstrName
            End Get
            Set(ByVal value As String)
                mstrName = value
            End Set
        End Property

        ''' <summary>
        ''' The collection takes the UID current at first access as its parent; changing UID
        ''' afterwards does not change the parent used by GetRelatedItemUID1s and
        ''' GetRelatedItemUID2s.
        ''' </summary>
        Public ReadOnly Property RelatedItems As LiteObjectCollection
            Get

                If mobjRels Is Nothing Then mobjRels = New LiteObjectCollection(UID)

                Return mobjRels
            End Get

        End Property

        Public Property DefUID As String
            Get
                Return mstrDefUID
            End Get
            Set(ByVal pstrDefUID As String)
                mstrDefUID = pstrDefUID
            End Set
        End Property

        Public Property UID1 As String
            Get
                Return mstrUID1
            End Get
            Set(ByVal pstrUID1 As String)
                mstrUID1 = pstrUID1
            End Set
        End Property

        Public Property UID2 As String
            Get
                Return mstrUID2
            End Get
            Set(ByVal pstrUID2 As String)
                mstrUID2 = pstrUID2
            End Set
        End Property

        Public Property DomainUID As String
            Get
                Return mstrDomainUID
            End Get
            Set(ByVal pstrDomainUID As String)
                mstrDomainUID = pstrDomainUID
            End Set
        End Property

        Public Property DomainUID1 As String
            Get
                Return mstrDomainUID1
            End Get
            Set(ByVal pstrDomainUID1 As String)
                mstrDomainUID1 = pstrDomainUID1
            End Set
        End Property

        Public Property DomainUID2 As String
            Get
                Return mstrDomainUID2
            End Get
            Set(ByVal pstrDomainUID2 As String)
                mstrDomainUID2 = pstrDomainUID2
            End Set
        End Property

        Public Property ContainerID As String
            Get
                Return mstrContainerID
            End Get
            Set(ByVal pstrContainerID As String)
                mstrContainerID = pstrContainerID
            End Set
        End Property

        Public Property IsRequired As String
            Get
                Return mstrIsRequired
            End Get
            Set(ByVal pstrIsRequired As String)
                mstrIsRequired = pstrIsRequired
            End Set
        End Property

        Public Property OrderValue As String
            Get
                Return mstrOrderValue
            End Get
            Set(ByVal pstrOrderValue As String)
                mstrOrderValue = pstrOrderValue
            End Set
        End Property

        Public Property Description As String
            Get
                Return mstrDesc
            End Get
            Set(ByVal pstrDesc As String)
                mstrDesc = pstrDesc
            End Set
        End Property

        Public Property DisplayName As String
            Get
                Return mstrDisplayName
            End Get
            Set(ByVal pstrDisplayName As String)
                mstrDisplayName = pstrDisplayName
            End Set
        End Property

        Public Property Config As String
            Get
                Return mstrConfig
            End Get
            Set(ByVal pstrConfig As String)
                mstrConfig = pstrConfig
            End Set
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Properties with no modelled interface are kept under the pseudo-interface key
        ''' NotModelled, which RemoveNotModelledInterface drops as a whole.
        ''' </summary>
        Public Sub AddPropertyNotModelled(ByVal pstrPDef As String, ByVal pstrValue As String)

            If String.IsNullOrWhiteSpace(pstrPDef) Then Throw New ArgumentException("PropertyDef is empty")

            Me.AddOrUpdateProperty("NotModelled", pstrPDef, pstrValue)

        End Sub

        ''' <summary>
        ''' Sets the value of one property under one interface, creating the interface's dictionary
        ''' if needed; an existing value is replaced. Each step allows for other threads adding the
        ''' same interface at the same time.
        ''' </summary>
        Public Sub AddOrUpdateProperty(ByVal pstrIDef As String, ByVal pstrPDef As String, ByVal pstrValue As String)

            If String.IsNullOrWhiteSpace(pstrIDef) Then Throw New ArgumentException("InterfaceDef is empty")
            If String.IsNullOrWhiteSpace(pstrPDef) Then Throw New ArgumentException("PropertyDef is empty")

            Dim lobjIDefProps As CustomConcurrentDictionary(Of String, String) = Nothing

            ' When the interface is absent, a new inner dictionary is offered; if TryAdd fails
            ' because another thread added the key first, the reference is cleared so the existing
            ' dictionary is fetched below.
            If Not Me.InterfaceAndProperties.ContainsKey(pstrIDef) Then

                lobjIDefProps = New CustomConcurrentDictionary(Of String, String)

                If Not InterfaceAndProperties.TryAdd(pstrIDef, lobjIDefProps) Then lobjIDefProps = Nothing

            End If

            ' Reached when the interface already existed or the add lost the race; the stored
            ' dictionary is read instead.
            If lobjIDefProps Is Nothing Then

                InterfaceAndProperties.TryGetValue(pstrIDef, lobjIDefProps)

                ' The key exists with a Nothing value, as AddInterface leaves it. TryUpdate swaps
                ' in a new dictionary only if the value is still Nothing; otherwise another thread
                ' has set one, and that dictionary is read and used.
                If lobjIDefProps Is Nothing Then

                    lobjIDefProps = New CustomConcurrentDictionary(Of String, String)

                    If Not InterfaceAndProperties.TryUpdate(pstrIDef, lobjIDefProps, Nothing) Then InterfaceAndProperties.TryGetValue(pstrIDef, lobjIDefProps)

                End If

            End If

            ' Adds the property when it is absent; otherwise reads the current value and replaces
            ' it only if it is still that value. If another thread changes it in between,
            ' TryUpdate returns False and the other thread's value remains.
            If Not lobjIDefProps.ContainsKey(pstrPDef) Then

                lobjIDefProps.TryAdd(pstrPDef, pstrValue)

            Else

                Dim strValue As String = ""
                If lobjIDefProps.TryGetValue(pstrPDef, strValue) Then

                    lobjIDefProps.TryUpdate(pstrPDef, pstrValue, strValue)

                End If

            End If

        End Sub

        ''' <summary>
        ''' Searches every interface for the property and returns the first value found, or an empty
        ''' string when no interface has it. Dictionary enumeration order is not defined, so when
        ''' two interfaces hold the same property def, which value is returned is not fixed.
        ''' </summary>
        Public Function GetProperty(ByVal pstrPDef As String) As String

            If String.IsNullOrWhiteSpace(pstrPDef) Then Throw New ArgumentException("PropertyDef is empty")

            Dim strValue As String = ""
            Dim IDefCollections As IEnumerable(Of String) = InterfaceAndProperties.Keys
            Dim lobjIDefProps As CustomConcurrentDictionary(Of String, String)

            For Each strIDefUID As String In IDefCollections

                lobjIDefProps = InterfaceAndProperties.Item(strIDefUID)

                ' Interfaces registered without properties hold Nothing and are skipped.
                If lobjIDefProps IsNot Nothing AndAlso lobjIDefProps.ContainsKey(pstrPDef) Then
                    If lobjIDefProps.TryGetValue(pstrPDef, strValue) Then
                        Exit For
                    End If
                End If

            Next

            Return strValue

        End Function

        ''' <summary>
        ''' Returns an empty string when the interface is absent or holds no dictionary. When the
        ''' interface exists without the property, TryGetValue sets its output to the default on
        ''' failure, so the result is Nothing.
        ''' </summary>
        Public Function GetProperty(ByVal pstrIDef As String, ByVal pstrPDef As String) As String

            If String.IsNullOrWhiteSpace(pstrIDef) Then Throw New ArgumentException("InterfaceDef is empty")
            If String.IsNullOrWhiteSpace(pstrPDef) Then Throw New ArgumentException("PropertyDef is empty")

            Dim strValue As String = ""

            Dim lobjIDefProps As CustomConcurrentDictionary(Of String, String) = Nothing
            If InterfaceAndProperties.TryGetValue(pstrIDef, lobjIDefProps) Then

                If lobjIDefProps IsNot Nothing Then
                    lobjIDefProps.TryGetValue(pstrPDef, strValue)
                End If
            End If

            Return strValue

        End Function

        ''' <summary>
        ''' Does nothing when the interface or property is absent; the interface entry itself stays,
        ''' even when left empty.
        ''' </summary>
        Public Sub DeleteProperty(ByVal pstrIDef As String, ByVal pstrPDef As String)

            If String.IsNullOrWhiteSpace(pstrIDef) Then Throw New ArgumentException("InterfaceDef is empty")
            If String.IsNullOrWhiteSpace(pstrPDef) Then Throw New ArgumentException("PropertyDef is empty")

            Dim lobjIDefProps As CustomConcurrentDictionary(Of String, String) = Nothing

            If InterfaceAndProperties.TryGetValue(pstrIDef, lobjIDefProps) Then
                If lobjIDefProps IsNot Nothing AndAlso lobjIDefProps.ContainsKey(pstrPDef) Then
                    Dim strValue As String = ""
                    lobjIDefProps.TryRemove(pstrPDef, strValue)

                End If
            End If
        End Sub

        ''' <summary>
        ''' Registers the interface with a Nothing placeholder instead of a dictionary;
        ''' AddOrUpdateProperty later replaces it, and ToXML emits an empty element for it.
        ''' </summary>
        Public Sub AddInterface(ByVal pstrIDef As String)

            If String.IsNullOrWhiteSpace(pstrIDef) Then Throw New ArgumentException("InterfaceDef is empty")

            If Not Me.InterfaceAndProperties.ContainsKey(pstrIDef) Then
                InterfaceAndProperties.TryAdd(pstrIDef, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Drops the interface and all its properties; an absent key leaves the object unchanged.
        ''' </summary>
        Public Sub RemoveInterface(ByVal pstrIDef As String)

            If String.IsNullOrWhiteSpace(pstrIDef) Then Throw New ArgumentException("InterfaceDef is empty")

            Dim lobjIDefProps As CustomConcurrentDictionary(Of String, String) = Nothing

            If Not Me.InterfaceAndProperties.TryRemove(pstrIDef, lobjIDefProps) Then
            End If

        End Sub

        Public Sub RemoveNotModelledInterface()

            RemoveInterface("NotModelled")

        End Sub

        ''' <summary>
        ''' Returns True only when both the interface and the property exist. If the interface
        ''' exists but the property does not, TryGetValue resets rstrResult to Nothing; if the
        ''' interface is absent, rstrResult is left as passed.
        ''' </summary>
        Public Function TryGetProperty(ByVal pstrInterfaceDefUID As String, ByVal pstrPropertyDefUID As String, ByRef rstrResult As String) As Boolean

            If String.IsNullOrWhiteSpace(pstrInterfaceDefUID) Then Throw New ArgumentException("InterfaceDef is empty")
            If String.IsNullOrWhiteSpace(pstrPropertyDefUID) Then Throw New ArgumentException("PropertyDef is empty")

            Dim blnFound As Boolean = False

            Dim lobjIDefProps As CustomConcurrentDictionary(Of String, String) = Nothing

            If Me.InterfaceAndProperties.TryGetValue(pstrInterfaceDefUID, lobjIDefProps) AndAlso lobjIDefProps IsNot Nothing Then

                blnFound = lobjIDefProps.TryGetValue(pstrPropertyDefUID, rstrResult)

            End If

            Return blnFound

        End Function

        ''' <summary>
        ''' Uses the reduced form: DomainUID, Config, ContainerID and the properties named in
        ''' ExcludeProperty are left out.
        ''' </summary>
        Public Function ToXML(ByVal pcolResourceLookup As Concurrent.ConcurrentDictionary(Of String, String)) As Xml.XmlElement

            Return Me.ToXML(False, pcolResourceLookup)

        End Function

        ''' <summary>
        ''' Builds a standalone element named after the class def UID, with an IObject child holding
        ''' the identity attributes, an optional ISchemaObj child, and one child per interface in
        ''' InterfaceAndProperties carrying each property as an attribute. pblnAllProperties adds
        ''' the domain, Config and ContainerID attributes and keeps the properties that
        ''' ExcludeProperty would drop.
        ''' </summary>
        Public Function ToXML(ByVal pblnAllProperties As Boolean, ByVal pcolResourceLookup As Concurrent.ConcurrentDictionary(Of String, String)) As Xml.XmlElement

            Dim lxdoDoc As New Xml.XmlDocument

            Dim lxelObject As Xml.XmlElement = lxdoDoc.CreateElement(ClassDefUID)
            lxdoDoc.AppendChild(lxelObject)

            Dim lxelISchema As Xml.XmlElement = Nothing

            ' IObject is always the first child and always carries OBID and UID, so IObject
            ' properties from the map are merged into it rather than creating a second element.
            Dim lxelIObject As Xml.XmlElement = lxdoDoc.CreateElement("IObject")
            lxelObject.AppendChild(lxelIObject)

            lxelIObject.SetAttribute("OBID", OBID)
            lxelIObject.SetAttribute("UID", UID)

            If pblnAllProperties Then lxelIObject.SetAttribute("DomainUID", DomainUID)

            If Not String.IsNullOrWhiteSpace(Name) Then lxelIObject.SetAttribute("Name", Name)

            If Not String.IsNullOrWhiteSpace(Description) Then lxelIObject.SetAttribute("Description", Description)

            If Not String.IsNullOrWhiteSpace(Config) AndAlso pblnAllProperties Then lxelIObject.SetAttribute("Config", Config)

            If Not String.IsNullOrWhiteSpace(ContainerID) AndAlso pblnAllProperties Then lxelIObject.SetAttribute("ContainerID", ContainerID)

            ' ISchemaObj is created only for SCHEMA-domain objects whose class def is not
            ' excluded. Its DisplayName attribute is written only when the DisplayName field is
            ' non-blank, but the value comes from GetDisplayName, so a resource lookup entry for
            ' the UID takes precedence.
            If DomainUID = "SCHEMA" AndAlso Not mcolIsExcludedSchemaDomainClassDef.Contains(ClassDefUID) Then
                lxelISchema = lxdoDoc.CreateElement("ISchemaObj")
                lxelObject.AppendChild(lxelISchema)

                If Not String.IsNullOrWhiteSpace(DisplayName) Then lxelISchema.SetAttribute("DisplayName", Me.GetDisplayName(pcolResourceLookup))
            End If

            For Each objInterfaceAndProperties As KeyValuePair(Of String, CustomConcurrentDictionary(Of String, String)) In Me.InterfaceAndProperties

                Dim lxelInterface As Xml.XmlElement = Nothing

                ' IObject and ISchemaObj properties go onto the elements already created above; an
                ' ISchemaObj interface with no schema element, and every other interface, gets a
                ' new element appended to the root.
                If objInterfaceAndProperties.Key = "IObject" Then
                    lxelInterface = lxelIObject
                ElseIf objInterfaceAndProperties.Key = "ISchemaObj" AndAlso lxelISchema IsNot Nothing Then
                    lxelInterface = lxelISchema
                Else
                    lxelInterface = lxdoDoc.CreateElement(objInterfaceAndProperties.Key)
                    lxelObject.AppendChild(lxelInterface)
                End If

                If Not objInterfaceAndProperties.Value Is Nothing Then
                    For Each objPropValuePair As KeyValuePair(Of String, String) In objInterfaceAndProperties.Value

                        ' Attributes from the dictionary are set after the field-based ones, so an
                        ' IObject entry named Name, for example, overwrites the Name attribute
                        ' written from the field.
                        If pblnAllProperties OrElse Not ExcludeProperty(objPropValuePair.Key) Then
                            lxelInterface.SetAttribute(objPropValuePair.Key, objPropValuePair.Value)
                        End If

                    Next
                End If

            Next

            ' The element belongs to a private XmlDocument; callers that place it in another
            ' document must import it first, as ToXMLForRel does.
            Return lxelObject

        End Function

        Public Function ToXMLForRel(ByVal pobjRelatedObjects As Concurrent.ConcurrentDictionary(Of String, LiteObject), ByVal pcolResourceLookup As Concurrent.ConcurrentDictionary(Of String, String)) As Xml.XmlElement

            Return Me.ToXMLForRel(pobjRelatedObjects, False, pcolResourceLookup)

        End Function

        ''' <summary>
        ''' Extends the ToXML output with relationship data: the two end UIDs, DefUID, optional
        ''' IsRequired and OrderValue, the domain UIDs when pblnAllProperties is set, and the OBID
        ''' of each end found in pobjRelatedObjects.
        ''' </summary>
        Public Function ToXMLForRel(ByVal pobjRelatedObjects As Concurrent.ConcurrentDictionary(Of String, LiteObject), ByVal pblnAllProperties As Boolean, ByVal pcolResourceLookup As Concurrent.ConcurrentDictionary(Of String, String)) As Xml.XmlElement

            Dim lxdoDoc As New Xml.XmlDocument

            ' ImportNode copies the element into this document, since an element owned by another
            ' XmlDocument cannot be appended here.
            Dim lxelObject As Xml.XmlElement = lxdoDoc.ImportNode(Me.ToXML(pblnAllProperties, pcolResourceLookup), True)
            lxdoDoc.AppendChild(lxelObject)

            Dim lxelIRel As Xml.XmlElement = Nothing

            ' When the interface map already has an IRel interface, ToXML produced an IRel
            ' element, and the attributes below are added to it instead of to a duplicate.
            Dim lxnIRel As Xml.XmlNode = lxelObject.SelectSingleNode("IRel")
            If Not lxnIRel Is Nothing Then
                lxelIRel = lxnIRel
            Else
                lxelIRel = lxdoDoc.CreateElement("IRel")
                lxelObject.AppendChild(lxelIRel)
            End If

            ' These attributes are set after the imported ones, so they replace any UID1, UID2 or
            ' DefUID values that came from the IRel property dictionary.
            lxelIRel.SetAttribute("UID1", Me.UID1)
            lxelIRel.SetAttribute("UID2", Me.UID2)

            If pblnAllProperties Then lxelIRel.SetAttribute("DomainUID1", DomainUID1)
            If pblnAllProperties Then lxelIRel.SetAttribute("DomainUID2", DomainUID2)

            lxelIRel.SetAttribute("DefUID", Me.DefUID)

            If Not String.IsNullOrWhiteSpace(Me.IsRequired) Then lxelIRel.SetAttribute("IsRequired", Me.IsRequired)

            If Not String.IsNullOrWhiteSpace(Me.OrderValue) Then lxelIRel.SetAttribute("OrderValue", Me.OrderValue)

            Dim lobjItem1 As LiteObject = Nothing
            Dim lobjItem2 As LiteObject = Nothing

            ' OBID1 and OBID2 are written only when the end object is found by UID; a missing end
            ' simply omits the attribute. Example: a UID1 found with OBID X gives OBID1 X, while
            ' an unknown UID2 gives no OBID2.
            If pobjRelatedObjects.TryGetValue(Me.UID1, lobjItem1) Then lxelIRel.SetAttribute("OBID1", lobjItem1.OBID)

            If pobjRelatedObjects.TryGetValue(Me.UID2, lobjItem2) Then lxelIRel.SetAttribute("OBID2", lobjItem2.OBID)

            Return lxelObject

        End Function

        ''' <summary>
        ''' These four property defs share their names with fields that ToXML writes only in the
        ''' all-properties form, so the reduced form drops them from the interface dictionaries too.
        ''' </summary>
        Private Function ExcludeProperty(ByVal pstrPDef As String) As Boolean

            Dim blnExclude As Boolean = False

            If pstrPDef = "ContainerID" Then
                blnExclude = True
            ElseIf pstrPDef = "DomainUID" Then
                blnExclude = True
            ElseIf pstrPDef = "DomainUID1" Then
                blnExclude = True
            ElseIf pstrPDef = "DomainUID2" Then
                blnExclude = True
            End If

            Return blnExclude

        End Function

        ''' <summary>
        ''' Chooses the displayed name by falling back through the resource lookup entry for the
        ''' UID, then DisplayName, Description (skipped when the object has an IEnumEnum interface),
        ''' Name and finally UID. In VB, Nothing compares equal to an empty string, so unset fields
        ''' fall through as well. Example: no lookup entry, an empty DisplayName, an IEnumEnum
        ''' interface and Name Pump give Pump.
        ''' </summary>
        Private Function GetDisplayName(ByVal pcolResourceLookup As Concurrent.ConcurrentDictionary(Of String, String)) As String

            Dim strName As String = ""

            If pcolResourceLookup.ContainsKey(Me.UID) Then pcolResourceLookup.TryGetValue(Me.UID, strName)

            If strName = "" Then

                strName = Me.DisplayName

                If strName = "" Then

                    If Not Me.InterfaceAndProperties.ContainsKey("IEnumEnum") Then strName = Me.Description

                    If strName = "" Then
                        strName = Me.Name

                        If strName = "" Then strName = Me.UID
                    End If
                End If
            End If

            Return strName

        End Function

#End Region

    End Class

    ''' <summary>
    ''' Holds relationship records keyed by relationship UID, all seen from the parent object whose
    ''' UID is stored and serialized with the collection.
    ''' </summary>
    <DataContract(Namespace:="")> _
    Public Class LiteObjectCollection
        Inherits CustomConcurrentDictionary(Of String, LiteObject)

        <DataMember(Name:="ParentUID")>
        Private mstrParentUID As String = ""

        Public Sub New(ByVal pstrParentUID As String)

            MyBase.New()

            mstrParentUID = pstrParentUID

        End Sub

        ''' <summary>
        ''' Missing keys are ignored.
        ''' </summary>
        Public Sub Remove(ByVal pstrRelUID As String)

            Dim lobjRel As LiteObject = Nothing
            TryRemove(pstrRelUID, lobjRel)

        End Sub

        ''' <summary>
        ''' Returns one UID1 among the matches, or an empty string when there is none; with several
        ''' matches, which one is returned follows dictionary order, which is not fixed.
        ''' </summary>
        Public Function GetRelatedItemUID1(ByVal pstrDefUID As String) As String

            Dim strResult As String = ""
            Dim lcolRelationships As IEnumerable(Of String) = Me.GetRelatedItemUID1s(pstrDefUID)

            If lcolRelationships.Count > 0 Then strResult = lcolRelationships.FirstOrDefault()

            Return strResult

        End Function

        Public Function GetRelatedItemUID2(ByVal pstrDefUID As String) As String

            Dim strResult As String = ""
            Dim lcolRelationships As IEnumerable(Of String) = Me.GetRelatedItemUID2s(pstrDefUID)

            If lcolRelationships.Count > 0 Then strResult = lcolRelationships.FirstOrDefault()

            Return strResult

        End Function

        ''' <summary>
        ''' Finds relationships of the given def whose UID2 is the parent and returns their UID1
        ''' ends. Example: parent P with a relationship of DefUID Contains, UID1 A and UID2 P gives
        ''' A for Contains. Where filters a snapshot, so concurrent changes do not disturb the loop.
        ''' </summary>
        Public Function GetRelatedItemUID1s(ByVal pstrDefUID As String) As IEnumerable(Of String)
            Dim Rels As New List(Of String)

            Dim lcolRels As IEnumerable(Of KeyValuePair(Of String, LiteObject)) = Me.Where(Function(lobjItem) lobjItem.Value.DefUID = pstrDefUID And lobjItem.Value.UID2 = Me.mstrParentUID).ToList
            If Not lcolRels Is Nothing AndAlso lcolRels.Count > 0 Then
                For Each lobjItem As KeyValuePair(Of String, LiteObject) In lcolRels
                    Rels.Add(lobjItem.Value.UID1)
                Next
            End If
            Return Rels
        End Function

        ''' <summary>
        ''' Mirrors GetRelatedItemUID1s: it matches relationships whose UID1 is the parent and
        ''' returns their UID2 ends.
        ''' </summary>
        Public Function GetRelatedItemUID2s(ByVal pstrDefUID As String) As IEnumerable(Of String)
            Dim Rels As New List(Of String)

            Dim lcolRels As IEnumerable(Of KeyValuePair(Of String, LiteObject)) = Me.Where(Function(lobjItem) lobjItem.Value.DefUID = pstrDefUID And lobjItem.Value.UID1 = Me.mstrParentUID).ToList
            If Not lcolRels Is Nothing AndAlso lcolRels.Count > 0 Then
                For Each lobjItem As KeyValuePair(Of String, LiteObject) In lcolRels
                    Rels.Add(lobjItem.Value.UID2)
                Next
            End If
            Return Rels
        End Function

        ''' <summary>
        ''' Returns every relationship of the def, whichever end the parent is on, by iterating the
        ''' live dictionary.
        ''' </summary>
        Public Function GetRels(ByVal pstrDefUID As String) As IEnumerable(Of LiteObject)

            Dim lcolRels As New List(Of LiteObject)

            For Each lobjRel As KeyValuePair(Of String, LiteObject) In Me

                If lobjRel.Value.DefUID = pstrDefUID Then lcolRels.Add(lobjRel.Value)

            Next

            Return lcolRels

        End Function

    End Class

    ''' <summary>
    ''' Serializable holder for one create config and a sequence of query configs.
    ''' </summary>
    <DataContract(Namespace:="", Name:="DefaultConfigs")>
    Public Class DefaultConfigs
        <DataMember(Name:="CreateConfig")>
        Public DefaultCreateConfig As LiteObject
        <DataMember(Name:="QueryConfigs")>
        Public DefaultQueryConfigs As IEnumerable(Of LiteObject)
    End Class

    <DataContract(Namespace:="", Name:="ItemsAndRelations")>
    Public Class ItemsAndRelations
        <DataMember(Name:="Items")>
        Public Items As CustomConcurrentDictionary(Of String, LiteObject)
        <DataMember(Name:="Rels")>
        Public Rels As CustomConcurrentDictionary(Of String, LiteObject)
        ''' <summary>
        ''' Gives empty dictionaries to code that builds the object directly; deserialization does
        ''' not run this constructor, so the fields then come from the payload.
        ''' </summary>
        Sub New()
            Items = New CustomConcurrentDictionary(Of String, LiteObject)
            Rels = New CustomConcurrentDictionary(Of String, LiteObject)
        End Sub
    End Class

End Namespace
