' Holds one model object as a class definition name plus a two-level map from interface name to
' property name to string value, and renders that map as XML. The constructors check and record
' the UID and optional OBID and copy each into the IObject interface through AddOrUpdateProperty,
' so the map is seeded before callers add more. AddInterface, AddOrUpdateProperty and the lookup
' methods all go through the lazily created InterfaceAndProperties, and XmlView walks the same map
' through GetInterfaceElements and GetPropertyAttributes. An interface may map to Nothing after
' AddInterface, and every reader of the map allows for that.
Imports System.Xml.Serialization
Imports Pelrenor.PPM.Common.Model.Interfaces
Imports System.Runtime.Serialization
Imports System.Xml.Linq

''' <summary>
''' IsReference:=True makes the data contract serializer keep object identity, so shared or circular
''' references such as an object and its relationships serialize once; that serializer does not run
''' the constructors below, so their checks do not apply to deserialized instances.
''' </summary>
<DataContractAttribute(IsReference:=True)>
Public MustInherit Class PPMDTOBase
    Implements IPPMDTOBase


    <DataMemberAttribute()>
    Private mstrUID As String

    <DataMemberAttribute()>
    Private mstrOBID As String

    <DataMemberAttribute()>
    Private mstrClassDefUID As String

    ''' <summary>
    ''' Created on first read of InterfaceAndProperties; GetInterfaceElements reads the field itself
    ''' and checks it for Nothing.
    ''' </summary>
    <DataMemberAttribute()>
    Private mobjInterfaceAndProperties As IDictionary(Of String, IDictionary(Of String, String)) = Nothing

    Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements IExtensibleDataObject.ExtensionData

    Public ReadOnly Property ClassDefUID As String Implements IPPMDTOBase.ClassDefUID
        Get
            Return mstrClassDefUID
        End Get
    End Property

    Public ReadOnly Property InterfaceAndProperties As IDictionary(Of String, IDictionary(Of String, String)) Implements IPPMDTOBase.InterfaceAndProperties
        Get
            If Me.mobjInterfaceAndProperties Is Nothing Then
                Me.mobjInterfaceAndProperties = New Dictionary(Of String, IDictionary(Of String, String))
            End If
            Return Me.mobjInterfaceAndProperties
        End Get
    End Property

    Public ReadOnly Property UID As String Implements IPPMDTOBase.UID
        Get
            Return Me.mstrUID
        End Get
    End Property

    Public ReadOnly Property OBID As String Implements IPPMDTOBase.OBID
        Get
            Return Me.mstrOBID
        End Get
    End Property

    Public ReadOnly Property XmlView As XElement Implements IPPMDTOBase.XmlView
        Get
            ' The class definition name becomes the root element name, so it must be a valid XML
            ' name or XElement throws; e.g. ClassDefUID "Pump" holding only IObject{UID="P1"}
            ' renders as <Pump><IObject UID="P1" /></Pump>.
            Dim lelRoot As New XElement(Me.ClassDefUID)
            lelRoot.Add(Me.GetInterfaceElements)

            Return lelRoot
        End Get
    End Property

    Private Function GetInterfaceElements() As IEnumerable(Of XElement)
        Dim lcolInterfaceElements As List(Of XElement) = Nothing
        If mobjInterfaceAndProperties IsNot Nothing Then
            lcolInterfaceElements = New List(Of XElement)

            For Each lkvpProperties As KeyValuePair(Of String, IDictionary(Of String, String)) In mobjInterfaceAndProperties
                ' One child element per interface, named by its key; an interface added without
                ' properties gets Nothing from GetPropertyAttributes and renders as an empty
                ' element.
                lcolInterfaceElements.Add(New XElement(lkvpProperties.Key, Me.GetPropertyAttributes(lkvpProperties.Value)))
            Next
        End If
        Return lcolInterfaceElements
    End Function

    Private Function GetPropertyAttributes(pcolProperties As IEnumerable(Of KeyValuePair(Of String, String))) As IEnumerable(Of XAttribute)
        Dim lcolPropertyAttributes As List(Of XAttribute) = Nothing
        If pcolProperties IsNot Nothing Then
            lcolPropertyAttributes = New List(Of XAttribute)

            For Each kvpProperty As KeyValuePair(Of String, String) In pcolProperties
                ' XAttribute rejects a null value, so properties stored as Nothing are left out of
                ' the XML instead of throwing.
                If kvpProperty.Value IsNot Nothing Then
                    lcolPropertyAttributes.Add(New XAttribute(kvpProperty.Key, kvpProperty.Value))
                End If
            Next
        End If
        Return lcolPropertyAttributes
    End Function

    ''' <summary>
    ''' Base Constructor which requires the Object Type and UID
    ''' </summary>
    ''' <param name="pstrUID"></param>
    ''' <param name="pstrClassDefUID"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pstrUID As String, ByVal pstrClassDefUID As String)

        If String.IsNullOrEmpty(pstrUID) Then
            Throw New ArgumentException("UID cannot be null")
        End If

        If String.IsNullOrEmpty(pstrClassDefUID) Then
            Throw New ArgumentException("ClassDef cannot be null")
        End If

        mstrClassDefUID = pstrClassDefUID

        mstrUID = pstrUID

        ' Storing the UID under IObject makes it appear in XmlView and be found by
        ' GetPropertyValue, alongside the field returned by UID.
        Me.AddOrUpdateProperty("IObject", "UID", pstrUID)

    End Sub

    ''' <summary>
    ''' Base Constructor which requires the Object Type, OBID and UID
    ''' </summary>
    ''' <param name="pstrOBID"></param>
    ''' <param name="pstrUID"></param>
    ''' <param name="pstrClassDefUID"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pstrOBID As String, ByVal pstrUID As String, ByVal pstrClassDefUID As String)
        ' Chaining runs the UID and class checks and seeds IObject/UID first, so an empty OBID is
        ' reported only after those pass.
        Me.New(pstrUID, pstrClassDefUID)
        If String.IsNullOrEmpty(pstrOBID) Then
            Throw New ArgumentException("OBID cannot be null")
        End If

        mstrOBID = pstrOBID

        Me.AddOrUpdateProperty("IObject", "OBID", pstrOBID)
    End Sub

    Public Sub AddOrUpdateProperty(pstrInterfaceDefUID As String, pstrPropertyDefUID As String, pstrPropertyValue As String) Implements IPPMDTOBase.AddOrUpdateProperty
        If String.IsNullOrWhiteSpace(pstrInterfaceDefUID) Then Throw New ArgumentException("InterfaceDef is empty")
        If String.IsNullOrWhiteSpace(pstrPropertyDefUID) Then Throw New ArgumentException("PropertyDef is empty")

        Dim lcolProperties As IDictionary(Of String, String) = Nothing
        ' Three cases: the interface is missing (created and added here), present with a
        ' dictionary (fetched below), or present but mapped to Nothing by AddInterface (replaced
        ' below with a new dictionary).
        If Not Me.InterfaceAndProperties.ContainsKey(pstrInterfaceDefUID) Then
            lcolProperties = New Dictionary(Of String, String)
            Me.InterfaceAndProperties.Add(pstrInterfaceDefUID, lcolProperties)

            ' 'Below code added to populate Properties for an Interface if exists
        End If
        If lcolProperties Is Nothing Then
            Me.InterfaceAndProperties.TryGetValue(pstrInterfaceDefUID, lcolProperties)
            If lcolProperties Is Nothing Then
                lcolProperties = New Dictionary(Of String, String)
                Me.InterfaceAndProperties(pstrInterfaceDefUID) = lcolProperties
            End If
        End If

        ' Keys use the default string comparer, so property names are case-sensitive; an existing
        ' value is overwritten, and Nothing is accepted but later left out of XmlView.
        If Not lcolProperties.ContainsKey(pstrPropertyDefUID) Then
            lcolProperties.Add(pstrPropertyDefUID, pstrPropertyValue)
        Else
            lcolProperties(pstrPropertyDefUID) = pstrPropertyValue
        End If

    End Sub

    Public Function GetPropertyValue(pstrPropertyDefUID As String) As String Implements IPPMDTOBase.GetPropertyValue
        If String.IsNullOrWhiteSpace(pstrPropertyDefUID) Then Throw New ArgumentException("PropertyDef UID is empty")

        'This DTO Object can have more than one interfaces.
        'This method to be used when we expect that the property is only found in one interface

        Dim lstrValue As String = Nothing
        ' Scans interfaces in the dictionary's enumeration order and stops at the first one
        ' holding the property; e.g. with IObject{Name="A"} and IPart{Name="B"} the result comes
        ' from whichever interface is enumerated first. Returns Nothing when no interface has it.
        Dim lcolInterfaceProperties As IEnumerable(Of String) = Me.InterfaceAndProperties.Keys
        For Each lstrInterface As String In lcolInterfaceProperties
            Dim lcolProperties As IDictionary(Of String, String) = Me.InterfaceAndProperties(lstrInterface)
            If lcolProperties IsNot Nothing AndAlso lcolProperties.ContainsKey(pstrPropertyDefUID) Then
                If lcolProperties.TryGetValue(pstrPropertyDefUID, lstrValue) Then Exit For
            End If
        Next

        Return lstrValue

    End Function



    Public Function GetPropertyValue(ByVal pstrInterfaceDefUID As String, ByVal pstrPropertyDefUID As String) As String Implements IPPMDTOBase.GetPropertyValue
        If String.IsNullOrWhiteSpace(pstrInterfaceDefUID) Then Throw New ArgumentException("InterfaceDef is empty")
        If String.IsNullOrWhiteSpace(pstrPropertyDefUID) Then Throw New ArgumentException("PropertyDef is empty")

        Dim lcolProperties As IDictionary(Of String, String) = Nothing
        Dim lstrValue As String = Nothing
        lcolProperties = Nothing
        ' Looks only in the named interface; a missing interface, one mapped to Nothing, or a
        ' missing property all return Nothing, the same as a stored Nothing.
        If Me.InterfaceAndProperties.TryGetValue(pstrInterfaceDefUID, lcolProperties) Then
            If lcolProperties IsNot Nothing Then
                lcolProperties.TryGetValue(pstrPropertyDefUID, lstrValue)
            End If
        End If

        Return lstrValue
    End Function

    Public Sub AddInterface(ByVal pstrInterfaceDefUID As String) Implements IPPMDTOBase.AddInterface


        If String.IsNullOrWhiteSpace(pstrInterfaceDefUID) Then Throw New ArgumentException("InterfaceDef is empty")

        ' An existing interface is left alone so its properties are kept; a new one maps to
        ' Nothing until AddOrUpdateProperty fills it.
        If Not Me.InterfaceAndProperties.ContainsKey(pstrInterfaceDefUID) Then
            Me.InterfaceAndProperties.Add(pstrInterfaceDefUID, Nothing)
        End If
    End Sub

    Public Function TryGetPropertyValue(ByVal pstrInterfaceDefUID As String, ByVal pstrPropertyDefUID As String, ByRef rstrResult As String) As Boolean Implements IPPMDTOBase.TryGetPropertyValue
        If String.IsNullOrWhiteSpace(pstrInterfaceDefUID) Then Throw New ArgumentException("InterfaceDef is empty")
        If String.IsNullOrWhiteSpace(pstrPropertyDefUID) Then Throw New ArgumentException("PropertyDef is empty")


        Dim lblnValueFound As Boolean = False
        Dim lcolProperties As IDictionary(Of String, String) = Nothing
        If Me.InterfaceAndProperties.TryGetValue(pstrInterfaceDefUID, lcolProperties) Then
            If lcolProperties IsNot Nothing Then
                ' True only when the property key exists, even if its value is Nothing; when the
                ' interface is missing or maps to Nothing, rstrResult keeps the caller's value.
                lblnValueFound = lcolProperties.TryGetValue(pstrPropertyDefUID, rstrResult)
            End If
        End If

        Return lblnValueFound
    End Function


End Class
