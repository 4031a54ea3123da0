' Wraps items returned by a page query as XML elements. Their name, OBID, domain, config and query
' config are read lazily from single-letter attributes and cached, and an attached DTO can be
' turned once into a lightweight schema object. Items sort by name, then OBID, then query config.
' Separately, Service pairs a target type with a service type, and ServiceCollection holds these
' pairs for one connection and picks out the ones that apply to a given type or its base classes.
Option Strict On
Option Explicit On 
Imports SPF.Client.Serialization

Namespace Administration
    Public Class PageQueryItem
        Implements IComparable(Of PageQueryItem)
        ''' <summary>
        ''' Each string cache starts empty and is filled from the element on first read. Because
        ''' empty is the only "not loaded" signal, a missing or empty attribute is read again from
        ''' the element on every access.
        ''' </summary>
        Private mstrOBID As String = ""
        Private mstrDomainUID As String = ""
        Private mstrQueryConfig As String = ""
        Private mstrName As String = ""
        Private mnodItem As Xml.XmlElement
        Private mobjDTOObject As Pelrenor.PPM.Common.Model.Classes.PPMDTOObject
        Private mstrConfig As String = ""
        ''' <summary>
        ''' Built on the first LiteIObject call that has a DTO, then reused. Later calls return it
        ''' unchanged, whatever session they pass.
        ''' </summary>
        Private mobjLiteObject As SPF.Client.Schema.Interface.IObject = Nothing
        ''' <summary>
        ''' Items made with this constructor have no DTO, so LiteIObject returns Nothing for them.
        ''' </summary>
        Public Sub New(ByVal pnodItem As Xml.XmlElement)
            mnodItem = pnodItem
        End Sub
        <CLSCompliant(False)> _
        Public Sub New(ByVal pnodItem As Xml.XmlElement, ByVal pobjDtoObject As Pelrenor.PPM.Common.Model.Classes.PPMDTOObject)
            mnodItem = pnodItem
            mobjDTOObject = pobjDtoObject
        End Sub
        <CLSCompliant(False)> _
        Public ReadOnly Property DTOObject() As Pelrenor.PPM.Common.Model.Classes.PPMDTOObject
            Get
                Return mobjDTOObject
            End Get
        End Property

        ''' <summary>
        ''' Creates the object from the DTO's class def UID, OBID and UID, then copies each
        ''' non-Nothing property value. Entries under the "IObject" interface set properties that
        ''' already exist on that interface. All other entries are added as new properties and also
        ''' recorded as dynamic relationship attributes (key "IDynRelProps") or as dynamic object
        ''' attributes (any other key).
        ''' </summary>
        Public Function LiteIObject(ByVal pobjSPFSession As SPFSession) As SPF.Client.Schema.Interface.IObject
            If mobjLiteObject Is Nothing AndAlso Not DTOObject Is Nothing Then
                mobjLiteObject = SPF.Client.Schema.Utilities.CreateObject(pobjSPFSession, DTOObject.ClassDefUID, DTOObject.OBID, DTOObject.UID)
                For Each DtoInterface As KeyValuePair(Of String, IDictionary(Of String, String)) In DTOObject.InterfaceAndProperties
                    For Each prop As KeyValuePair(Of String, String) In DtoInterface.Value
                        ' Nothing values are skipped, so such properties keep their existing value
                        ' or are never added.
                        If Not prop.Value Is Nothing Then
                            If DtoInterface.Key = "IObject" Then
                                mobjLiteObject.Interfaces(DtoInterface.Key).Properties(prop.Key).SetValue(prop.Value)
                            Else
                                Dim spfprop As SPF.Client.Schema.Model.Property = mobjLiteObject.Properties.Add(prop.Key)
                                spfprop.SetValue(prop.Value)
                                If DtoInterface.Key = "IDynRelProps" Then
                                    mobjLiteObject.DynRelAttributes.Add(prop.Key, spfprop)
                                Else
                                    mobjLiteObject.DynObjAttributes.Add(prop.Key, spfprop)
                                End If
                            End If
                        End If
                    Next
                Next
            End If
            Return mobjLiteObject
        End Function
        ''' <summary>
        ''' Reads attribute "o"; the getters below read "c", "d", "q" and "n" in the same cached
        ''' way.
        ''' </summary>
        Public ReadOnly Property OBID() As String
            Get
                If String.IsNullOrEmpty(mstrOBID) Then
                    mstrOBID = mnodItem.GetAttribute("o")
                End If
                Return mstrOBID
            End Get
        End Property
        Public ReadOnly Property Config() As String
            Get
                If String.IsNullOrEmpty(mstrConfig) Then
                    mstrConfig = mnodItem.GetAttribute("c")
                End If
                Return mstrConfig
            End Get
        End Property
        Public ReadOnly Property DomainUID() As String
            Get
                If String.IsNullOrEmpty(mstrDomainUID) Then
                    mstrDomainUID = mnodItem.GetAttribute("d")
                End If
                Return mstrDomainUID
            End Get
        End Property
        Public ReadOnly Property QueryConfig() As String
            Get
                If String.IsNullOrEmpty(mstrQueryConfig) Then
                    mstrQueryConfig = mnodItem.GetAttribute("q")
                End If
                Return mstrQueryConfig
            End Get

        End Property
        Public ReadOnly Property Name() As String
            Get
                If String.IsNullOrEmpty(mstrName) Then
                    mstrName = mnodItem.GetAttribute("n")
                End If
                Return mstrName
            End Get
        End Property
        ''' <summary>
        ''' Joins the values with no separator. For example, Name "Pump", OBID "7" and QueryConfig
        ''' "Q" give "Pump7Q", so different items can produce the same text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name & OBID & QueryConfig
        End Function

        ''' <summary>
        ''' Orders by Name, then OBID, then QueryConfig, using VB string operators under this file's
        ''' default binary comparison. For example, OBIDs "X2" and "X10" with equal names compare as
        ''' 1, because '2' sorts after '1'. The result is 0 only when all three values match.
        ''' </summary>
        Public Function CompareTo(ByVal other As PageQueryItem) As Integer Implements System.IComparable(Of Administration.PageQueryItem).CompareTo
            Dim lngreturn As Integer = 0
            If Name = other.Name Then
                If OBID > other.OBID Then
                    lngreturn = 1
                ElseIf OBID < other.OBID Then
                    lngreturn = -1
                ElseIf OBID = other.OBID Then
                    If QueryConfig > other.QueryConfig Then
                        lngreturn = 1
                    ElseIf QueryConfig < other.QueryConfig Then
                        lngreturn = -1
                    End If
                End If
            ElseIf Name > other.Name Then
                lngreturn = 1
            ElseIf Name < other.Name Then
                lngreturn = -1
            End If

            Return lngreturn
        End Function

    End Class
    ''' <summary>
    ''' Immutable pair of types. It is created through ServiceCollection.Add or by code within this
    ''' assembly.
    ''' </summary>
    Public Class Service
        Private mobjTargetType As Type
        Private mobjServiceType As Type
        Protected Friend Sub New(ByVal targetType As Type, ByVal serviceType As Type)
            mobjServiceType = serviceType
            mobjTargetType = targetType
        End Sub
        Public ReadOnly Property TargetType() As Type
            Get
                Return mobjTargetType
            End Get
        End Property
        Public ReadOnly Property ServiceType() As Type
            Get
                Return mobjServiceType
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Typed list over CollectionBase that also carries the connection it was made for.
    ''' </summary>
    Public Class ServiceCollection
        Inherits CollectionBase
        Private mobjSPFConnection As SPFConnection
        Protected Friend Sub New(ByVal pobjSPFConnection As SPFConnection)
            mobjSPFConnection = pobjSPFConnection
        End Sub

        Public ReadOnly Property SPFConnection() As SPFConnection
            Get
                Return mobjSPFConnection
            End Get
        End Property
        Default Public Property Item(ByVal index As Integer) As Service
            Get
                Return CType(List.Item(index), Service)
            End Get
            Set(ByVal value As Service)
                List.Item(index) = value
            End Set
        End Property
        Public Function Add(ByVal pobjTargetType As Type, ByVal pobjServiceType As Type) As Integer
            ' Returns the index at which the new Service was stored.
            Return Add(New Service(pobjTargetType, pobjServiceType))
        End Function
        Public Function Add(ByVal pobjService As Service) As Integer
            Return List.Add(pobjService)
        End Function
        ''' <summary>
        ''' Returns a new collection for the same connection. It holds every service whose target
        ''' type equals the given type or is one of its base classes, kept in insertion order. For
        ''' example, for a class Derived that inherits Base, services registered for Base and for
        ''' Derived both match. IsSubclassOf ignores interfaces, so a service that targets an
        ''' interface matches only when the interface type itself is passed.
        ''' </summary>
        Public Function GetServices(ByVal pobjTargetType As Type) As ServiceCollection
            Dim objCol As New ServiceCollection(Me.SPFConnection)
            Dim objEnum As System.Collections.IEnumerator

            objEnum = Me.GetEnumerator
            Do While objEnum.MoveNext
                Dim objService As Service = CType(objEnum.Current, Service)
                ' Or evaluates both tests. This is harmless here because neither test has side
                ' effects.
                If pobjTargetType.Equals(objService.TargetType) Or pobjTargetType.IsSubclassOf(objService.TargetType) Then objCol.Add(objService)
            Loop
            objEnum = Nothing

            Return objCol
        End Function
    End Class
End Namespace
