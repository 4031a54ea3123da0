' These classes wrap a ServerRequest that has already been executed, and read its XML reply. The
' QueryRequest execute methods build them. Each constructor reads only the scalar values at once:
' /Reply/Count, /Reply/MaxCount, and any /Reply/SBys, which are handed to the session. Object
' dictionaries, structure lists and query-item sets are built from the reply on first read and
' cached in fields. Every Structures getter brackets deserialisation between
' ServerRequest.ClearRelsForObjs and OnRefreshObjects. TerminatedItemsQueryResult changes only how
' each container node is turned into objects.
Namespace Administration

    ''' <summary>
    ''' Query Count/Contents of containers, special use . . .
    ''' </summary>
    ''' <remarks></remarks>
    Public Class QueryResult
#Region " Private member variables "

        ''' <summary>
        ''' Stays 0 when the reply has no /Reply/Count node. CInt raises an exception if the node's
        ''' text is not a valid integer.
        ''' </summary>
        Private mlngCount As Integer
        ''' <summary>
        ''' Two getters write this cache: IObjectDictionary and Container. If Container is read
        ''' first, it stores its InstantiateObjectsInToContainer result here, so a later
        ''' IObjectDictionary read returns that result instead of calling InstantiateContainer.
        ''' </summary>
        Private mobjCollection As Schema.Collection.IObjectDictionary = Nothing
        Private mobjContainer As Schema.Collection.ContainerObjectDictionary = Nothing
#End Region

        Private mobjServerRequest As ServerRequest = Nothing
        Private mobjQueryItems As Generic.Dictionary(Of String, String)

        ''' <summary>
        ''' Instersects server query request with client
        ''' </summary>
        ''' <param name="pobjServerRequest"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal pobjServerRequest As ServerRequest)
            mobjServerRequest = pobjServerRequest

            ' Only the count is read at construction; all other reply parts are parsed on demand.
            Dim reply As Xml.XmlNode = pobjServerRequest.Response.SelectSingleNode("/Reply/Count")
            If reply Is Nothing = False Then mlngCount = CInt(reply.InnerText)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return mlngCount
            End Get
        End Property

        ''' <summary>
        ''' Instantiates Query response object
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property IObjectDictionary() As Schema.Collection.IObjectDictionary
            Get
                ' The cache is filled only when a /Reply/Container node exists. Otherwise it stays
                ' Nothing, so each read repeats the lookup and returns Nothing.
                If mobjCollection Is Nothing Then
                    If mobjServerRequest.Response.SelectSingleNode("/Reply/Container") Is Nothing = False Then
                        mobjCollection = mobjServerRequest.Session.InstantiateContainer(mobjServerRequest.Response.SelectSingleNode("/Reply/Container"))
                    End If
                End If
                Return mobjCollection
            End Get
        End Property

        Public ReadOnly Property Container() As Schema.Collection.ContainerObjectDictionary
            Get
                If mobjContainer Is Nothing Then

                    ' The dictionary is created before the reply is checked, so Container never
                    ' returns Nothing. If the reply holds no container node, it returns an empty
                    ' dictionary that is cached all the same.
                    mobjContainer = New Schema.Collection.ContainerObjectDictionary(mobjServerRequest.Session)
                    If mobjServerRequest.Response.SelectSingleNode("/Reply/Container") Is Nothing = False Then
                        ' The objects are loaded into mobjContainer, which is what this property
                        ' returns. The call's own return value goes into the cache shared with
                        ' IObjectDictionary.
                        mobjCollection = mobjServerRequest.Session.InstantiateObjectsInToContainer(mobjContainer, mobjServerRequest.Response.SelectSingleNode("/Reply/Container").ChildNodes)
                    ElseIf mobjServerRequest.Response.SelectSingleNode("/Reply/Container/Container") Is Nothing = False Then
                        mobjCollection = mobjServerRequest.Session.InstantiateObjectsInToContainer(mobjContainer, mobjServerRequest.Response.SelectSingleNode("/Reply/Container/Container").ChildNodes)
                    End If
                End If

                Return mobjContainer
            End Get
        End Property

        Public ReadOnly Property Item(ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary) As Schema.Collection.IObjectDictionary
            Get
                ' This property has no cache. Each read instantiates the reply's objects again
                ' into the container the caller supplies, and returns Nothing when the reply has
                ' no /Reply/Container.
                Dim objCollection As Schema.Collection.IObjectDictionary = Nothing
                If mobjServerRequest.Response.SelectSingleNode("/Reply/Container") Is Nothing = False Then
                    objCollection = mobjServerRequest.Session.InstantiateObjectsInToContainer(pobjContainer, mobjServerRequest.Response.SelectSingleNode("/Reply/Container").ChildNodes)
                End If

                Return objCollection
            End Get
        End Property

        ''' <summary>
        ''' Returns o and d attributes of direct query surfacing items on start doc
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property QueryItems() As Generic.Dictionary(Of String, String)
            Get
                ' Built once, keyed on each OBJS child's "o" attribute with its "d" attribute as
                ' the value. The reply must contain /Reply/OBJS. Dictionary.Add throws
                ' ArgumentException if two children share the same "o" value.
                If mobjQueryItems Is Nothing Then
                    mobjQueryItems = New Generic.Dictionary(Of String, String)
                    For Each nodQueryItem As Xml.XmlElement In mobjServerRequest.Response.SelectSingleNode("/Reply/OBJS").ChildNodes
                        mobjQueryItems.Add(nodQueryItem.GetAttribute("o"), nodQueryItem.GetAttribute("d"))
                    Next
                End If

                Return mobjQueryItems
            End Get
        End Property

        Public ReadOnly Property ServerRequest() As ServerRequest
            Get
                Return mobjServerRequest
            End Get
        End Property

    End Class

    ''' <summary>
    ''' This is a multi-config result that deserialises every reply container through a dictionary
    ''' the caller passes in. ExecuteMultiConfigQueryIncludingTerminated passes a new
    ''' ContainerObjectDictionary for the session.
    ''' </summary>
    Public Class TerminatedItemsQueryResult
        Inherits MultiConfigQueryResult

#Region "Constructor"

        Public Sub New(ByVal pobjServerRequest As ServerRequest, ByVal pobjContainer As Schema.Collection.ContainerObjectDictionary)
            MyBase.New(pobjServerRequest)
            ' Container is assigned after the base constructor runs. That is enough, because the
            ' base constructor only reads counts, and the overridden DeserialiseContainerNode is
            ' not called until a Structures property is read.
            Me.Container = pobjContainer
        End Sub
#End Region

        Public Property Container As Schema.Collection.ContainerObjectDictionary

        ''' <summary>
        ''' This replaces the session-level InstantiateContainer used by the base class. Each
        ''' container node is instantiated through the supplied Container dictionary, and only that
        ''' node's structure is returned.
        ''' </summary>
        Protected Overrides Function DeserialiseContainerNode(ByVal pobjXml As Xml.XmlNode) As Schema.Collection.StructuredObjectCollection

            'then we need to populate the object based on the container
            Dim objContainer As Schema.Collection.ContainerObjectDictionary = Me.Container.InstantiateContainer(pobjXml)
            Return objContainer.GetStructure()
        End Function
    End Class

    ''' <summary>
    ''' Wraps the reply of a MultiConfigQuery or MultiConfigQueryCount request. That reply may hold
    ''' several /Reply/Container nodes, one structure per node.
    ''' </summary>
    Public Class MultiConfigQueryResult
        Private mlngCount As Integer
        Private marrStructures As ArrayList = Nothing

        Private mobjServerRequest As ServerRequest = Nothing
        Private mobjQueryItemsByConfig As Generic.HashSet(Of PageQueryItem)
        ''' <summary>
        ''' Filled from /Reply/MaxCount when that node exists; otherwise 0.
        ''' </summary>
        Private mlngMaxCount As Integer

#Region " Constructors "

        Public Sub New(ByVal pobjServerRequest As ServerRequest)
            mobjServerRequest = pobjServerRequest

            Dim nodCount As Xml.XmlNode = pobjServerRequest.Response.SelectSingleNode("/Reply/Count")
            If nodCount Is Nothing = False Then mlngCount = CInt(nodCount.InnerText)
            Dim nodMaxCount As Xml.XmlNode = pobjServerRequest.Response.SelectSingleNode("/Reply/MaxCount")
            If nodMaxCount Is Nothing = False Then mlngMaxCount = CInt(nodMaxCount.InnerText)
        End Sub
#End Region

        ''' <summary>
        ''' Structures calls this once for each /Reply/Container node. Subclasses override it to
        ''' change where the node's objects are instantiated.
        ''' </summary>
        Protected Overridable Function DeserialiseContainerNode(ByVal pobjXml As Xml.XmlNode) As Schema.Collection.StructuredObjectCollection
            'then we need to populate the object based on the container
            Dim objContainer As Schema.Collection.ContainerObjectDictionary = mobjServerRequest.Session.InstantiateContainer(pobjXml)
            Return objContainer.GetStructure()
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return mlngCount
            End Get
        End Property

        ''' <summary>
        ''' Uses the /Reply/Container as opposed to /Reply/Container/Container
        ''' It easier to deserialise the node beneath the most parent element of the ResultObject
        ''' So just call mobjServerRequest.Session.InstantiateContainer(mobjServerRequest.Response.SelectSingleNode("/Reply/Container")) instead
        ''' This should mean the deserialisation of containers will be faster, as the query results are no longer enclosed within
        ''' another Container tag
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Structures() As ArrayList
            Get
                ' Structures and StructuresIntoContainer share marrStructures. Whichever is read
                ' first decides how the list is built, and the other then returns that same cached
                ' list.
                If marrStructures Is Nothing Then
                    ' The list that ClearRelsForObjs returns is passed to OnRefreshObjects in the
                    ' Finally block. The refresh therefore runs even if deserialising a container
                    ' throws.
                    Dim lstRefreshObjs As Generic.List(Of String) = mobjServerRequest.ClearRelsForObjs()
                    Try
                        marrStructures = New ArrayList
                        ' Containers are added in document order. A reply with no /Reply/Container
                        ' gives an empty list, not Nothing.
                        For Each nodContainer As Xml.XmlNode In mobjServerRequest.Response.SelectNodes("/Reply/Container")
                            'then we need to populate the object based on the container
                            Dim objContainerObjDict As Schema.Collection.StructuredObjectCollection = DeserialiseContainerNode(nodContainer)
                            marrStructures.Add(objContainerObjDict)
                        Next
                    Finally
                        mobjServerRequest.OnRefreshObjects(lstRefreshObjs)
                    End Try
                End If
                Return marrStructures
            End Get
        End Property

        Public ReadOnly Property StructuresIntoContainer() As ArrayList
            Get
                If marrStructures Is Nothing Then
                    Dim lstRefreshObjs As Generic.List(Of String) = mobjServerRequest.ClearRelsForObjs()
                    Try
                        marrStructures = New ArrayList
                        For Each nodContainer As Xml.XmlNode In mobjServerRequest.Response.SelectNodes("/Reply/Container")
                            'then we need to populate the object based on the container
                            Dim objContainerObjDict As Schema.Collection.StructuredObjectCollection = mobjServerRequest.Session.InstantiateObjectsInToContainer(nodContainer.ChildNodes).GetStructure()
                            marrStructures.Add(objContainerObjDict)
                        Next
                    Finally
                        mobjServerRequest.OnRefreshObjects(lstRefreshObjs)
                    End Try
                End If
                Return marrStructures
            End Get
        End Property

        Public ReadOnly Property ServerRequest() As ServerRequest
            Get
                Return mobjServerRequest
            End Get
        End Property

        Public ReadOnly Property MaxCount() As Integer
            Get
                Return mlngMaxCount
            End Get
        End Property

        Public ReadOnly Property QueryItemsByConfig() As Generic.HashSet(Of PageQueryItem)
            Get
                ' Built once, by flattening two levels: each OBJS child groups items, and all
                ' their items go into one set with the grouping dropped. If the reply has no
                ' /Reply/OBJS, the result is an empty set.
                If mobjQueryItemsByConfig Is Nothing Then
                    mobjQueryItemsByConfig = New Generic.HashSet(Of PageQueryItem)
                    If mobjServerRequest.Response.SelectSingleNode("/Reply/OBJS") Is Nothing = False Then
                        For Each nodQueryItemsOfConfig As Xml.XmlNode In mobjServerRequest.Response.SelectSingleNode("/Reply/OBJS").ChildNodes
                            For Each nodQueryItem As Xml.XmlNode In nodQueryItemsOfConfig.ChildNodes
                                mobjQueryItemsByConfig.Add(New PageQueryItem(CType(nodQueryItem, Xml.XmlElement)))
                            Next
                        Next
                    End If
                End If

                Return mobjQueryItemsByConfig
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Result of PageQueryExecuteMultiConfigQuery. It keeps the page size and the QueryRequest that
    ''' ran it, along with the shared ServerRequest.
    ''' </summary>
    Public Class MultiConfigPageQueryResult

        Private marrStructures As Generic.List(Of Schema.Collection.StructuredObjectCollection)
        Private mobjServerRequest As ServerRequest = Nothing
        Private mobjQueryRequest As QueryRequest = Nothing
        Private mlngCount As Integer = 0
        Private mintPageCount As Integer = 0

        Public Sub New(ByVal pintPageCount As Integer, ByVal pobjServerRequest As ServerRequest, ByVal pobjQueryRequest As QueryRequest)
            mobjServerRequest = pobjServerRequest
            mobjQueryRequest = pobjQueryRequest
            mintPageCount = pintPageCount

            Dim Count As Xml.XmlNode = pobjServerRequest.Response.SelectSingleNode("/Reply/Count")
            If Count Is Nothing = False Then
                mlngCount = CInt(Count.InnerText)
            End If

            ' Any SBys nodes in the reply are handed to the session at construction. This happens
            ' once per result, before any structures are read.
            If pobjServerRequest.Response.SelectNodes("/Reply/SBys").Count > 0 Then
                mobjServerRequest.Session.OnDeSerializeSBys(pobjServerRequest.Response.SelectNodes("/Reply/SBys"))
            End If
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return mlngCount
            End Get
        End Property

        Public ReadOnly Property Structures() As Generic.List(Of Schema.Collection.StructuredObjectCollection)
            Get
                ' This uses the same clear, deserialise and refresh pattern as
                ' MultiConfigQueryResult.Structures. It always instantiates each container through
                ' the session and has no overridable hook.
                If marrStructures Is Nothing Then
                    Dim lstRefreshObjs As Generic.List(Of String) = mobjServerRequest.ClearRelsForObjs()
                    Try
                        marrStructures = New Generic.List(Of Schema.Collection.StructuredObjectCollection)
                        For Each nodContainer As Xml.XmlNode In mobjServerRequest.Response.SelectNodes("/Reply/Container")
                            'then we need to populate the object based on the container
                            Dim objContainer As Schema.Collection.ContainerObjectDictionary = mobjServerRequest.Session.InstantiateContainer(nodContainer)
                            Dim objContainerObjDict As Schema.Collection.StructuredObjectCollection = objContainer.GetStructure()
                            marrStructures.Add(objContainerObjDict)
                        Next
                    Finally
                        mobjServerRequest.OnRefreshObjects(lstRefreshObjs)
                    End Try
                End If
                Return marrStructures
            End Get
        End Property

        Public ReadOnly Property ServerRequest() As ServerRequest
            Get
                Return mobjServerRequest
            End Get
        End Property

        Public ReadOnly Property PageCount() As Integer
            Get
                Return mintPageCount
            End Get
        End Property

        ''' <summary>
        ''' Cache for PageQueryItemsByConfig, keyed by the UID attribute of each OBJS child.
        ''' </summary>
        Private mobjPageQueryItemsByConfig As Generic.Dictionary(Of String, Generic.HashSet(Of PageQueryItem))

        Public ReadOnly Property PageQueryItemsByConfig() As Generic.Dictionary(Of String, Generic.HashSet(Of PageQueryItem))
            Get
                If mobjPageQueryItemsByConfig Is Nothing Then
                    mobjPageQueryItemsByConfig = New Generic.Dictionary(Of String, Generic.HashSet(Of PageQueryItem))
                    ' Unlike MultiConfigQueryResult.QueryItemsByConfig, this loop does not check
                    ' whether /Reply/OBJS exists, so the reply must contain it. If two OBJS
                    ' children carry the same UID, Dictionary.Add throws ArgumentException.
                    For Each nodQueryItemsOfConfig As Xml.XmlNode In mobjServerRequest.Response.SelectSingleNode("/Reply/OBJS").ChildNodes
                        Dim strConfigUID As String = CType(nodQueryItemsOfConfig, Xml.XmlElement).GetAttribute("UID")
                        mobjPageQueryItemsByConfig.Add(strConfigUID, New Generic.HashSet(Of PageQueryItem))
                        For Each nodQueryItem As Xml.XmlNode In nodQueryItemsOfConfig.ChildNodes
                            mobjPageQueryItemsByConfig(strConfigUID).Add(New PageQueryItem(CType(nodQueryItem, Xml.XmlElement)))
                        Next
                    Next
                End If

                Return mobjPageQueryItemsByConfig
            End Get
        End Property

        ''' <summary>
        ''' This is the QueryRequest that ran the page query. Its internal ServerRequest is the same
        ''' object that the ServerRequest property returns.
        ''' </summary>
        Public ReadOnly Property QueryRequest() As QueryRequest
            Get
                Return mobjQueryRequest
            End Get
        End Property
    End Class
End Namespace
