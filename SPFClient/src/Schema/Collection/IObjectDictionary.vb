' Declares the contract for a keyed, ordered collection of schema objects, plus a typed enumerator
' for walking it. The contract layers object-specific typed members over ISmartComponentCollection
' and IDictionary. Entries can be reached by index, by key string or by a query type and search
' value, and filtering returns another dictionary of the same interface. The collection can also
' be sorted and written to XML nodes, and commit, delete and relation-expansion requests apply to
' the whole set. Several members are declared Shadows, so which member a call reaches depends on
' the static type of the reference it is made through.
Imports SPF.SmartComponentModel

Namespace Schema.Collection

    Public Interface IObjectDictionary
        Inherits ISmartComponentCollection, IDictionary


        ''' <summary>
        ''' Listeners subscribe to both events to follow membership changes, and each event delivers
        ''' its data through BaseObjectEventArgs.
        ''' </summary>
        Event ItemAdded(ByVal sender As Object, ByVal e As Schema.Model.BaseObjectEventArgs)
        Event ItemRemoved(ByVal sender As Object, ByVal e As Schema.Model.BaseObjectEventArgs)

#Region "Properties"

        ReadOnly Property ItemByName(ByVal name As String) As SPF.Client.Schema.Interface.IObject

        ' The following exist due to a bug in the compiler, optional value does not compile properly when calling a default method
        ' this bug only occures when doing downcasts.  I've remarked the methods out in the class and redefined them here.
        Default Overloads Property Item(ByVal index As Integer) As SPF.Client.Schema.Interface.IObject
        Default Overloads Property Item(ByVal uid As String) As SPF.Client.Schema.Interface.IObject
        ''' <summary>
        ''' searchValue is typed Object so that one overload serves every QueryTypes member, and
        ''' nothing in the signature checks that the value matches the chosen type.
        ''' </summary>
        Default Overloads Property Item(ByVal searchType As SPF.Client.Schema.Collection.QueryTypes, ByVal searchValue As Object) As SPF.Client.Schema.Interface.IObject
        ''' <summary>
        ''' Both Items overloads return an IObjectDictionary rather than a single object, so a
        ''' result can be passed straight into further filtering, sorting or expansion calls on the
        ''' same interface.
        ''' </summary>
        Overloads ReadOnly Property Items(ByVal pstrInterfaceDef As String) As IObjectDictionary
        Overloads ReadOnly Property Items(ByVal searchType As SPF.Client.Schema.Collection.QueryTypes, ByVal searchValue As Object) As IObjectDictionary
        Property Comparer() As System.Collections.IComparer
        Property Sorted() As Boolean
        ReadOnly Property SPFSession() As Administration.SPFSession
        Property CompSchema() As String
        Property Scope() As String
        Property SoftwareVersion() As String
#End Region

#Region "Interface Methods"

        Overloads Sub Add(ByVal value As SPF.Client.Schema.Interface.IObject)
        Overloads Sub AddRange(ByVal value As IObjectDictionary)
        Overloads Sub AddRangeUniquely(ByVal value As IObjectDictionary)
        ''' <summary>
        ''' Shadows hides every inherited Remove of that name, so through an IObjectDictionary
        ''' reference only this IObject overload is visible, while a reference typed as IDictionary
        ''' still binds to the key-based Remove; RemoveAt below is hidden the same way.
        ''' </summary>
        Shadows Sub Remove(ByVal value As SPF.Client.Schema.Interface.IObject)
        Shadows Sub RemoveAt(ByVal index As Integer)
        Overloads Function Contains(ByVal value As SPF.Client.Schema.Interface.IObject) As Boolean
        ''' <summary>
        ''' ContainsByObid tests by OBID while Contains(String) takes a UID, and the separate name
        ''' is needed because two overloads with a single String parameter could not coexist.
        ''' </summary>
        Overloads Function ContainsByObid(ByVal obid As String) As Boolean
        Overloads Function Contains(ByVal uid As String) As Boolean
        ''' <summary>
        ''' KeyOf and IndexOf translate between positional and keyed access, letting callers move
        ''' between the Integer and String Item overloads.
        ''' </summary>
        Function KeyOf(ByVal index As Integer) As String
        Function IndexOf(ByVal value As SPF.Client.Schema.Interface.IObject) As Integer
        ''' <summary>
        ''' Shadows replaces the inherited GetEnumerator, so For Each over an
        ''' IObjectDictionary-typed variable receives an IObjectEnumerator, whose Value yields typed
        ''' objects without casting Current.
        ''' </summary>
        Shadows Function GetEnumerator() As IObjectEnumerator

#End Region

#Region "Sort Methods"

        Sub Sort()
        Sub Sort(ByVal pstrInterface As String, ByVal pstrProperty As String)
        Sub Sort(ByVal comparer As System.Collections.IComparer)

#End Region

#Region "To Node Methods"

        Function GetNode() As System.Xml.XmlNode
        Function GetNode(ByVal pstrContainerName As String) As System.Xml.XmlNode
        Function GetNode(ByVal ptypOutputTypes As SPF.Client.Schema.Collection.NodeOutputTypes) As System.Xml.XmlNode
        ''' <summary>
        ''' The four GetNode overloads cover every combination of an optional container element name
        ''' and a NodeOutputTypes choice.
        ''' </summary>
        Function GetNode(ByVal pstrContainerName As String, ByVal ptypOutputTypes As SPF.Client.Schema.Collection.NodeOutputTypes) As System.Xml.XmlNode

#End Region
#Region "Refresh Methods"
        ''' <summary>
        ''' Performs a refresh on all properties for the key objects in the collection
        ''' </summary>
        ''' <remarks></remarks>
        Sub Refresh()
#End Region
#Region "Facade Methods"
        Sub Delete()
        Sub Terminate()
        Sub SetStructure(ByVal value As SPF.Client.Schema.Collection.StructuredObjectCollection)
        Function GetStructure() As SPF.Client.Schema.Collection.StructuredObjectCollection
        Function GetStructure(ByVal pstrColumnSetUID As String) As SPF.Client.Schema.Collection.StructuredObjectCollection
        Sub InValidate()
        Sub Commit()
        Sub CommitAsync()
        Function GetLatestPropertyValueForConsolidatedSet(pstrPropertyDefUID As String) As ISmartAttribute
#End Region

        Function GetObjectsNode() As System.Xml.XmlNode
        Function GetObjectsNode(ByVal pstrElementName As String) As System.Xml.XmlNode
        Sub GetObjectsAppendToNode(ByVal pnodObjects As System.Xml.XmlNode)
        Function GetStructuredObjectsNode() As System.Xml.XmlNode

#Region "Relationship Methods"

        ''' <summary>
        ''' Visual Basic fixes the optional defaults, an empty column set name and no container, at
        ''' each call site. Changing them here therefore has no effect on already compiled callers
        ''' until those callers are rebuilt.
        ''' </summary>
        Function ExpandRelation(ByVal pstrPathDefn As String, Optional ByVal pstrColumnSetName As String = "", Optional ByVal pobjContainer As IObjectDictionary = Nothing) As IObjectDictionary
        Function ExpandRelationClientOnly(ByVal pstrPathDefn As String) As IObjectDictionary


#End Region

    End Interface

#Region "Enumerator"

    ''' <summary>
    ''' Extends IEnumerator so that standard iteration still works, while Value exposes the current
    ''' entry as an IObject.
    ''' </summary>
    Public Interface IObjectEnumerator
        Inherits IEnumerator

        ReadOnly Property Value() As SPF.Client.Schema.Interface.IObject

    End Interface

#End Region

End Namespace
