Imports System.Xml
Imports SPF.Client.Administration
Imports System.ComponentModel
Imports SPF.Client.Schema.Model
Imports System.Collections.Specialized
Imports SPF.Client.Schema.Interface
Imports SPF.SmartComponentModel
Imports SPF.Client.Configuration

Namespace Schema.Collection

    ''' <summary>
    ''' THis class is being designed to replace the keyed collection, since it takes more that 1 property to uniquely identify
    ''' and object for a given definition
    ''' The key to uniquely identify an object within a given definition is its obid, so that will be the dictionary key, within an object
    ''' multiple definitions wil have the same obid, so they will be indovidually stored with in a collection of objects keyed by the obid
    ''' Defintion uniquelty identifies that object within a definition
    ''' </summary>
    ''' <remarks>The base objectdictionary will be keyed by obid, which is not unique to base objects, so some caution should be exercised</remarks>
    Public Class ObjectDictionary
        Implements IObjectDictionary, IList

        ''' <summary>
        ''' Specifies to the caller that an item has been added to the collection
        ''' </summary>
        ''' <remarks></remarks>
        Public Event ItemAdded(ByVal Sender As Object, ByVal e As BaseObjectEventArgs) Implements IObjectDictionary.ItemAdded

        ''' <summary>
        ''' Specifies to the caller that an item has been removed from the collection
        ''' </summary>
        ''' <remarks></remarks>
        Public Event ItemRemoved(ByVal Sender As Object, ByVal e As BaseObjectEventArgs) Implements IObjectDictionary.ItemRemoved

        ''' <summary>
        ''' Holds a boolean state as to where the root is sorted
        ''' </summary>
        ''' <remarks></remarks>
        Private mblnSorted As Boolean

        ''' <summary>
        ''' Holds the reference to the sessiom object that supports this root. 
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjSPFSession As Administration.SPFSession

        ''' <summary>
        ''' Member Private variable to contain inner Sort Array List
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjInnerArrayList As ArrayList

        ''' <summary>
        ''' Member Private variable to contain inner OBID HashTable List
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjInnerOBIDHashTable As IDictionary

        ''' <summary>
        ''' Member Private variable to contain the mappings to an object based on the uid
        ''' uid is not unique, as it changes for different objects in different definitions
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjUIDToOBIDMappings As IDictionary

        ''' <summary>
        ''' Member Private variable to contain Sort Comparer
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjComparer As IComparer

        ''' <summary>
        ''' Member Private variable to contain the raw delivered structure response
        ''' </summary>
        ''' <remarks></remarks>
        Private mobjStructure As StructuredObjectCollection

        ''' <summary>
        ''' Member Private variable to contain the CompSchema of the container as returned
        ''' </summary>
        ''' <remarks></remarks>
        Private mstrCompSchema As String = "SPFComponent"


        ''' <summary>
        ''' Member Private variable to contain the Scope of the container as returned
        ''' </summary>
        ''' <remarks></remarks>
        Private mstrScope As String = "Data"


        ''' <summary>
        ''' Member Private variable to contain the SoftwareVersion of the container as returned
        ''' </summary>
        ''' <remarks></remarks>
        Private mstrSoftwareVersion As String = "04.00.00.01"

        ''' <summary>
        ''' Overloaded Constructor
        ''' </summary>
        ''' <param name="pobjSPFSession"></param>
        ''' <remarks></remarks>
        Public Sub New(ByRef pobjSPFSession As SPFSession)
            MyBase.New()

            'Set the local objects
            mobjSPFSession = pobjSPFSession

        End Sub

        ''' <summary>
        ''' Implementation of public Searching Property. Depending on supplied value, will perform a 
        ''' Lookup appropriate to the object class.
        ''' </summary>
        ''' <param name="searchType"></param>
        ''' <param name="searchValue"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public Overloads Property Item(ByVal searchType As QueryTypes, ByVal searchValue As Object) As IObject Implements IObjectDictionary.Item
            Get
                Dim lobjEnumerator As IObjectEnumerator

                Select Case searchType
                    Case QueryTypes.Obid
                        'If obid - straight lookup
                        Return ItemByObid(CStr(searchValue))
                    Case QueryTypes.UID
                        'If UID, item by UID
                        Return Item(CStr(searchValue))
                    ' Returns the first match in enumeration order, so which of several same-named
                    ' objects comes back depends on Sorted and the comparer. searchValue must not
                    ' be Nothing, since ToString is called on it; the same holds for the class
                    ' definition search below.
                    Case QueryTypes.Name
                        lobjEnumerator = Me.GetEnumerator
                        While lobjEnumerator.MoveNext
                            If lobjEnumerator.Value.Name = searchValue.ToString Then Return lobjEnumerator.Value
                        End While
                        lobjEnumerator = Nothing

                        'no object matching criteria
                        Return Nothing

                    Case QueryTypes.ClassDefinitionUID
                        lobjEnumerator = Me.GetEnumerator
                        While lobjEnumerator.MoveNext
                            If lobjEnumerator.Value.ClassDefinitionUID = searchValue.ToString Then Return lobjEnumerator.Value
                        End While
                        lobjEnumerator = Nothing

                        'no object matching criteria
                        Return Nothing

                    ' CInt rounds half to even, so 2.5 selects index 2 and 3.5 selects index 4.
                    Case QueryTypes.Index
                        'If index, find object at index location        
                        Return Item(CInt(searchValue))

                    ' Unhandled query types return Nothing rather than throwing.
                    Case Else
                        Return Nothing

                End Select
            End Get
            Set(ByVal Value As IObject)
                ReplaceItem(Item(searchType, searchValue), Value)
            End Set

        End Property

        ''' <summary>
        ''' Provides indexed (ordinal) access to the collection contents
        ''' </summary>
        ''' <param name="index"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>If invalid, returns nothing</remarks>
        Default Public Overloads Property Item(ByVal index As Integer) As IObject Implements IObjectDictionary.Item
            Get
                Dim lintCurrentIndex As Integer
                Dim lobjEnumerator As IObjectEnumerator

                'Before processing determine if the underlying arraylist has been sorted
                If Sorted Then
                    ' index must be 0 to Count - 1 here, as ArrayList throws
                    ' ArgumentOutOfRangeException otherwise.
                    Return CType(InnerArrayList(index), IObject)

                Else
                    'If not sorted, return object based on OBID Dictionary Key, this is not the real key

                    lintCurrentIndex = 0
                    ' Unsorted lookup walks the dictionary in Hashtable order, so reading Item(0)
                    ' to Item(Count - 1) costs quadratic time. With 1,000 objects that is about
                    ' 500,500 steps. An index past the end returns Nothing.
                    lobjEnumerator = Me.GetEnumerator
                    While lobjEnumerator.MoveNext
                        If lintCurrentIndex = index Then
                            Return lobjEnumerator.Value
                        End If

                        lintCurrentIndex += 1
                    End While
                    lobjEnumerator = Nothing

                    'No item at specified index
                    Return Nothing

                End If
            End Get
            Set(ByVal Value As IObject)
                ReplaceItem(Item(index), Value)

            End Set

        End Property

        ''' <summary>
        ''' Implementation of public property indexed by UID
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Returns nothing if mapping not found. Throws exception if other errors occur.</remarks>
        Default Public Overloads Property Item(ByVal uid As String) As SPF.Client.Schema.Interface.IObject Implements IObjectDictionary.Item
            Get
                Dim lstrOBIDCollection As StringCollection

                ' A uid with no mapping yields Nothing. The uid must not be Nothing, because
                ' Hashtable rejects a null key.
                lstrOBIDCollection = CType(UIDToOBIDMappings.Item(uid), StringCollection)
                If lstrOBIDCollection Is Nothing Then Return Nothing
                If lstrOBIDCollection.Count > 0 Then
                    ' Returns the earliest-mapped obid still held. With obids "A" then "B" under
                    ' one uid, this gives A; once A is removed, it gives B.
                    Return ItemByObid(lstrOBIDCollection(0))
                End If

                Return Nothing

            End Get
            Set(ByVal Value As SPF.Client.Schema.Interface.IObject)
                ReplaceItem(Item(uid), Value)

            End Set

        End Property

        ''' <summary>
        ''' Implementation of ISmartComponentCollection Indexer
        ''' </summary>
        ''' <param name="index"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property ISmartComponentCollection_Item(ByVal index As Integer) As SmartComponentModel.ISmartComponent Implements SmartComponentModel.ISmartComponentCollection.Item
            Get
                Return Item(index)

            End Get
        End Property

        ''' <summary>
        ''' Implementation of ISmartComponentCollection Indexer
        ''' </summary>
        ''' <param name="name"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property ISmartComponentCollection_Item(ByVal name As String) As SmartComponentModel.ISmartComponent Implements SmartComponentModel.ISmartComponentCollection.Item
            Get
                Return ItemByName(name)

            End Get
        End Property

        ''' <summary>
        ''' Implementation or "Get" only public Searching property to enable lookup by name
        ''' </summary>
        ''' <param name="Name"></param>
        ''' <value>None</value>
        ''' <returns>IObject matching searchvValue or nothing</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ItemByName(ByVal Name As String) As IObject Implements IObjectDictionary.ItemByName
            Get
                'Use the generic search property
                Return Item(QueryTypes.Name, Name)
            End Get
        End Property

        ''' <summary>
        ''' Implementation of public Obid Searching Property
        ''' </summary>
        ''' <param name="obid"></param>
        ''' <value>New Value</value>
        ''' <returns>Object matching supplied OBID</returns>
        ''' <remarks></remarks>
        Public Overridable Property ItemByObid(ByVal obid As String) As IObject
            Get
                'return item from the inner obid dictionary
                Return CType(InnerOBIDDictionary(obid), IObject)

            End Get
            Set(ByVal Value As IObject)
                ReplaceItem(ItemByObid(obid), Value)
            End Set

        End Property

        ''' <summary>
        ''' Replaces an existing object (if any) with the supplied one, keeping its sorted position
        ''' </summary>
        ''' <param name="pobjExisting"></param>
        ''' <param name="pobjValue"></param>
        ''' <remarks></remarks>
        Private Sub ReplaceItem(ByVal pobjExisting As IObject, ByVal pobjValue As IObject)
            Dim lintIndex As Integer = -1

            If pobjExisting IsNot Nothing Then
                If Sorted Then lintIndex = InnerArrayList.IndexOf(pobjExisting)
                Remove(pobjExisting)
            End If

            If pobjValue IsNot Nothing Then
                Add(pobjValue)
                If Sorted AndAlso lintIndex >= 0 AndAlso InnerArrayList.Count > 0 _
                    AndAlso InnerArrayList(InnerArrayList.Count - 1) Is pobjValue Then
                    InnerArrayList.RemoveAt(InnerArrayList.Count - 1)
                    InnerArrayList.Insert(lintIndex, pobjValue)
                End If
            End If

        End Sub


        ''' <summary>
        ''' Returns the Items matching the supplied search criteria
        ''' </summary>
        ''' <param name="searchType"></param>
        ''' <param name="searchValue"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property Items(ByVal searchType As QueryTypes, ByVal searchValue As Object) As IObjectDictionary Implements IObjectDictionary.Items
            Get
                Dim lobjObjectDictionary As IObjectDictionary
                Dim lobjObjectElement As IObject
                Dim lobjEnumerator As IObjectEnumerator

                Select Case searchType

                    ' Results are new dictionaries holding the same object instances. Adding or
                    ' removing in a result leaves this dictionary unchanged, and each result
                    ' starts unsorted. CreateDictionary lets a derived class choose the result
                    ' type.
                    Case QueryTypes.Name
                        lobjObjectDictionary = CreateDictionary()

                        '----- We queried on the name so just gather the amount of objects by that name
                        lobjEnumerator = Me.GetEnumerator
                        While lobjEnumerator.MoveNext
                            If TypeOf lobjEnumerator.Value Is IObject Then
                                lobjObjectElement = lobjEnumerator.Value
                                If lobjObjectElement.Name = searchValue.ToString Then
                                    lobjObjectDictionary.Add(lobjObjectElement)
                                End If
                            End If

                        End While
                        lobjEnumerator = Nothing
                        Return lobjObjectDictionary
                    Case QueryTypes.ClassDefinitionUID
                        lobjObjectDictionary = CreateDictionary()
                        '----- We are querying by the class definition uid so just gather the objects specified by it
                        lobjEnumerator = Me.GetEnumerator
                        While lobjEnumerator.MoveNext
                            If TypeOf lobjEnumerator.Value Is IObject Then
                                lobjObjectElement = lobjEnumerator.Value

                                If lobjObjectElement.ClassDefinitionUID = searchValue.ToString Then
                                    lobjObjectDictionary.Add(lobjObjectElement)
                                End If
                            End If

                        End While
                        lobjEnumerator = Nothing
                        Return lobjObjectDictionary

                    ' Obid, UID and Index are not handled here and give Nothing, not an empty
                    ' dictionary.
                    Case Else
                        Return Nothing

                End Select

            End Get
        End Property

        ''' <summary>
        ''' Returns a IObject IobjectDictionary based on the supplied interface definition. Contains a reference to objdictionary
        ''' </summary>
        ''' <param name="pstrInterfaceDef"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property Items(ByVal pstrInterfaceDef As String) As IObjectDictionary Implements IObjectDictionary.Items
            Get
                Dim lobjObject As IObject
                Dim lobjDict As ObjectDictionary
                Dim lobjEnumerator As IObjectEnumerator

                'create new dictionary
                lobjDict = New ObjectDictionary(SPFSession)

                ' The result is built with New ObjectDictionary rather than CreateDictionary, so
                ' it is always the base type. Objects are matched by the interface names in each
                ' object's Interfaces.
                lobjEnumerator = Me.GetEnumerator()
                While lobjEnumerator.MoveNext()

                    lobjObject = lobjEnumerator.Value

                    'Check for interface support
                    If lobjObject.Interfaces.Contains(pstrInterfaceDef) Then lobjDict.Add(lobjObject)

                End While

                lobjEnumerator = Nothing

                Return lobjDict


            End Get
        End Property


        ''' <summary>
        ''' Returns the assigned comparer
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Property Comparer() As System.Collections.IComparer Implements IObjectDictionary.Comparer
            Get
                Return mobjComparer

            End Get
            Set(ByVal Value As System.Collections.IComparer)
                mobjComparer = Value
            End Set

        End Property

        ''' <summary>
        ''' Implements a mechanism to determine whether the root should be sorted by definition
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Property Sorted() As Boolean Implements IObjectDictionary.Sorted
            Get
                Return mblnSorted

            End Get
            Set(ByVal Value As Boolean)
                ' Setting True sorts with the current Comparer, which may be Nothing. Unlike
                ' Sort(), it does not create the default Name comparer.
                If Value Then
                    OnSort()
                Else
                    ' Clearing the flag leaves the sort list as it was. Enumeration and indexing
                    ' switch to the dictionary at once, and the next OnSort rebuilds the list.
                    mblnSorted = Value
                End If

            End Set

        End Property

        ''' <summary>
        ''' returns the amount of items in the list
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property Count() As Integer Implements IObjectDictionary.Count
            Get
                ' Count always comes from the dictionary, whatever Sorted is.
                Return InnerOBIDDictionary.Count

            End Get
        End Property

        ''' <summary>
        ''' Whether the objectdictionary is of fixed size
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property IsFixedSize() As Boolean Implements IDictionary.IsFixedSize
            Get
                Return InnerOBIDDictionary.IsFixedSize

            End Get
        End Property

        ''' <summary>
        ''' Whether the objectdictionary is read only, if false, changes to this collection will alter the original object's collection
        ''' It is possible however to set this to a readonly collection
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property IsReadOnly() As Boolean Implements IDictionary.IsReadOnly
            Get
                Return InnerOBIDDictionary.IsReadOnly

            End Get
        End Property

        ''' <summary>
        ''' Returns the keys (obids) of the inner dictionary
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property System_Collections_IDictionary_Keys() As ICollection Implements IDictionary.Keys
            Get
                Return InnerOBIDDictionary.Keys

            End Get
        End Property

        ''' <summary>
        ''' Returns the values (objects) of the inner dictionary
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property System_Collections_IDictionary_Values() As ICollection Implements IDictionary.Values
            Get
                Return InnerOBIDDictionary.Values

            End Get
        End Property

        ''' <summary>
        ''' Returns the object to the base ienumerator
        ''' </summary>
        ''' <value>string</value>
        ''' <returns>returns the value in the list, if no item exists which matches the key, a null will be returned, if the key is null, a system.argumentnullexception will be throwns</returns>
        ''' <remarks></remarks>
        Private Overloads Property System_Collections_IDictionary_Item(ByVal key As Object) As Object Implements System.Collections.IDictionary.Item
            Get
                ' The key is converted with CStr and looked up as an obid.
                Return ItemByObid(CStr(key))

            End Get
            Set(ByVal Value As Object)
                ItemByObid(CStr(key)) = CType(Value, IObject)

            End Set

        End Property

        ''' <summary>
        ''' Provides indexed access to the collection contents through IList
        ''' </summary>
        ''' <param name="index"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Overloads Property System_Collections_IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
            Get
                Return Item(index)

            End Get
            Set(ByVal Value As Object)
                Item(index) = CType(Value, IObject)

            End Set

        End Property

        ''' <summary>
        ''' Returns whether the inner dictionary is synchronized
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return InnerOBIDDictionary.IsSynchronized

            End Get
        End Property

        ''' <summary>
        ''' Returns the object determining whether the dictionary is synchronized
        ''' </summary>
        ''' <value>Returns the object which equals to null if this concrete object is null</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return InnerOBIDDictionary.SyncRoot

            End Get
        End Property

        ''' <summary>
        ''' Member Private variable to contain inner Sort Array List
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property InnerArrayList() As ArrayList
            Get
                ' Initial capacity is the object count at first use, and the list grows as needed.
                If mobjInnerArrayList Is Nothing Then
                    'Create the inner arraylist
                    mobjInnerArrayList = New ArrayList(InnerOBIDDictionary.Count)

                End If

                Return mobjInnerArrayList

            End Get
        End Property

        ''' <summary>
        ''' Member Private variable to contain objects keyed by obid
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property InnerOBIDDictionary() As IDictionary
            Get
                If mobjInnerOBIDHashTable Is Nothing Then
                    'Create the inner OBIDHashTable
                    mobjInnerOBIDHashTable = New Hashtable

                End If

                Return mobjInnerOBIDHashTable

            End Get
        End Property

        ''' <summary>
        ''' Member private variable to contain the uid to obid mappings
        ''' Each uid is mapped to a StringCollection of the obids of the objects carrying that uid
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property UIDToOBIDMappings() As IDictionary
            Get
                If mobjUIDToOBIDMappings Is Nothing Then
                    'Create the inner OBIDHashTable
                    mobjUIDToOBIDMappings = New Hashtable

                End If

                Return mobjUIDToOBIDMappings

            End Get
        End Property

        ''' <summary>
        ''' Implementation of public SPF Connection object
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property SPFSession() As Administration.SPFSession Implements IObjectDictionary.SPFSession
            Get
                Return mobjSPFSession

            End Get
        End Property

        ''' <summary>
        ''' Property for the CompSchema of this container
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CompSchema() As String Implements IObjectDictionary.CompSchema
            Get
                Return mstrCompSchema

            End Get
            Set(ByVal value As String)
                mstrCompSchema = value

            End Set

        End Property

        ''' <summary>
        ''' Property for the Scope of this container
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Scope() As String Implements IObjectDictionary.Scope
            Get
                Return mstrScope

            End Get
            Set(ByVal value As String)
                mstrScope = value

            End Set

        End Property


        ''' <summary>
        ''' Property for the SoftwareVersion of this container
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SoftwareVersion() As String Implements IObjectDictionary.SoftwareVersion
            Get
                Return mstrSoftwareVersion

            End Get
            Set(ByVal value As String)
                mstrSoftwareVersion = value

            End Set

        End Property

        ''' <summary>
        ''' Refreshes all objects in the collection
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Refresh() Implements IObjectDictionary.Refresh
            ' Each object's Refresh is given Nothing.
            Dim enumerator As IObjectEnumerator

            'Refresh all objects in root
            enumerator = Me.GetEnumerator
            While enumerator.MoveNext
                enumerator.Value.Refresh(Nothing)
            End While

            enumerator = Nothing

        End Sub

        ''' <summary>
        ''' Deletes all objects in the collection
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Delete() Implements IObjectDictionary.Delete
            ' Objects are identified through GetObjectNode, not their full GetNode content.
            Dim lobjRequest As ServerRequest

            'Create a root deletion request
            lobjRequest = SPFSession.CreateRequest("Delete")

            'Add request info to the server message
            lobjRequest.AddQueryElement(GetObjectsNode())

            'Delete the objects
            lobjRequest.Execute()

        End Sub

        ''' <summary>
        ''' Terminates all objects in the collection
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Terminate() Implements IObjectDictionary.Terminate
            Dim lobjRequest As ServerRequest

            'Create a root termination request
            lobjRequest = SPFSession.CreateRequest("Terminate")

            'Add request info to the server message
            lobjRequest.AddQueryElement(GetObjectsNode())

            'Terminate the objects
            lobjRequest.Execute()

        End Sub

        ''' <summary>
        ''' Save all objects in the collection.
        ''' </summary>
        ''' <remarks>The user can have no idea whether a collection is going to be inserted or updated, or even terminated or deleted
        ''' the user expects at this stage for this to be taken care of and make the relevent changes in the db</remarks>
        Public Sub Commit() Implements IObjectDictionary.Commit
            ' The request carries the InternalLoader node, with created objects and all others in
            ' separate child containers. Failures reported in the response are thrown as an
            ' exception once Execute returns.
            Dim lobjRequest As ServerRequest

            'Create a save request
            lobjRequest = SPFSession.CreateRequest("WizardProcessor")

            'Add request info to the server message
            lobjRequest.AddQueryElement(GetNode(NodeOutputTypes.InternalLoader))

            'Save the objects
            lobjRequest.Execute()

            'Check for response exceptions
            If lobjRequest.HasFailures Then Throw lobjRequest.GetFailureException

        End Sub

        ''' <summary>
        ''' Asynchronously Save all objects in thecollection.
        ''' </summary>
        ''' <remarks>The user can have no idea whether a collection is going to be inserted or updated, or even terminated or deleted
        ''' the user expects at this stage for this to be taken care of and make the relevent changes in the db</remarks>
        Public Sub CommitAsync() Implements IObjectDictionary.CommitAsync
            ' The XML is built here from the objects as they stand at this call, before
            ' ExecuteAsync is invoked.
            Dim lobjRequest As ServerRequest

            'Create a save request
            lobjRequest = SPFSession.CreateRequest("WizardProcessor")

            'Add request info to the server message
            lobjRequest.AddQueryElement(GetNode(NodeOutputTypes.InternalLoader))

            'Submit for asynchronous execution
            lobjRequest.ExecuteAsync()

        End Sub

        ''' <summary>
        ''' Insert method, throws exception is not sorted
        ''' </summary>
        ''' <param name="index"></param>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Sub Insert(ByVal index As Integer, ByVal value As IObject)
            'Can only insert when sorted
            If Sorted Then
                'Insert value into array list
                InnerArrayList.Insert(index, value)
            Else
                Throw New SPFException(6414)
            End If

        End Sub

        ''' <summary>
        ''' Adds a value to the list
        ''' </summary>
        ''' <param name="value"></param>
        '''<remarks>
        ''' Objects are keyed by obid; an object whose obid is already contained is not added again.
        ''' Once added, the ItemAdded event is raised through OnInsertComplete.
        '''</remarks>
        Public Overridable Sub Add(ByVal value As IObject) Implements IObjectDictionary.Add
            ' value must not be Nothing. OBID and UID are read once here, so the same keys go into
            ' the dictionary and the uid map.
            Dim lstrOBID As String = value.OBID
            Dim lstrUID As String = value.UID
            Dim lstrOBIDCollection As StringCollection

            'Check to see if OBID is already contained in inneropiddictionary, 
            '   in which case we dont need to do anything
            'Repeated OBID can happen in the case of the PlusType Object that required to add into both Interface Object and the class type object
            If Not InnerOBIDDictionary.Contains(lstrOBID) Then

                ' OnInsert runs before any structure changes, and only for an obid not yet held. A
                ' repeated obid is skipped with no events, even when it comes with a different
                ' instance. While sorted, the new object is appended at the end of the sort list,
                ' not placed by the comparer; call Sort again to reorder.
                OnInsert(value)

                'Add object to arraylist
                If Sorted Then InnerArrayList.Add(value)

                'Add object reference to OBID
                InnerOBIDDictionary.Add(lstrOBID, value)

                'Add object OBID to UID
                lstrOBIDCollection = CType(UIDToOBIDMappings.Item(lstrUID), StringCollection)

                'Add a new OBID Collection if it doesn't already exist
                If lstrOBIDCollection Is Nothing Then
                    lstrOBIDCollection = New StringCollection
                    ' Several objects can share a uid. Their obids are kept in the
                    ' StringCollection in the order added.
                    UIDToOBIDMappings.Add(lstrUID, lstrOBIDCollection)

                End If

                'Check to see whether the obid already exists in the the stringcollection
                If Not lstrOBIDCollection.Contains(lstrOBID) Then
                    'Now add the obid
                    lstrOBIDCollection.Add(lstrOBID)
                End If

                ' ItemAdded is raised only after the dictionary, sort list and uid map all hold
                ' the object, so handlers already find it through any lookup.
                OnInsertComplete(value)

            End If

        End Sub

        ''' <summary>
        ''' Performs a simple addition of the objects's property lists
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Overridable Sub AddRange(ByVal value As IObjectDictionary) Implements IObjectDictionary.AddRange
            Dim enumerator As IObjectEnumerator

            'Copy all items in values to root enumerator
            enumerator = value.GetEnumerator
            While enumerator.MoveNext
                ' Add skips obids already held, so passing this same dictionary adds nothing and
                ' does not disturb the enumeration.
                Add(enumerator.Value)
            End While
            enumerator = Nothing

        End Sub

        ''' <summary>
        ''' Performs a simple addition of the objects's property lists, only if they are not currently in the list
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Overridable Sub AddRangeUniquely(ByVal value As IObjectDictionary) Implements IObjectDictionary.AddRangeUniquely
            Dim enumerator As IObjectEnumerator

            enumerator = value.GetEnumerator
            While enumerator.MoveNext
                'Add item if is not already in list
                'To Check of OBID rather than UID
                If Not InnerOBIDDictionary.Contains(enumerator.Value.OBID) Then Add(enumerator.Value)
            End While
            enumerator = Nothing
        End Sub

        ''' <summary>
        ''' Removes a value from the list
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Overridable Sub Remove(ByVal value As IObject) Implements IObjectDictionary.Remove
            Dim lstrOBIDCollection As StringCollection

            ' Nothing checks that the object is held. OnRemove, OnRemoveComplete and ItemRemoved
            ' run either way, while Hashtable.Remove and ArrayList.Remove leave their lists
            ' unchanged for an absent entry.
            OnRemove(value)

            'Remove object to arraylist
            If Sorted Then InnerArrayList.Remove(value)

            'Remove object reference from OBID Dictionary
            InnerOBIDDictionary.Remove(value.OBID)

            'Remove object OBID from UID
            lstrOBIDCollection = CType(UIDToOBIDMappings.Item(value.UID), StringCollection)

            'Remove the obid collection if it exists
            If Not lstrOBIDCollection Is Nothing Then
                lstrOBIDCollection.Remove(value.OBID)

                'remove mapping if no objects follow it
                If lstrOBIDCollection.Count = 0 Then UIDToOBIDMappings.Remove(value.UID)

            End If

            OnRemoveComplete(value)

        End Sub

        ''' <summary>
        ''' Removes a value from the list
        ''' </summary>
        ''' <param name="obid"></param>
        ''' <remarks></remarks>
        Public Sub Remove(ByVal obid As String)
            ' The obid must be held. For an unknown obid ItemByObid gives Nothing, and
            ' Remove(IObject) reads the OBID and UID of what it receives.
            Remove(ItemByObid(obid))

        End Sub

        ''' <summary>
        ''' Removes object at specified index
        ''' </summary>
        ''' <param name="index"></param>
        ''' <remarks></remarks>
        Public Sub RemoveAt(ByVal index As Integer) Implements IObjectDictionary.RemoveAt
            'Can only remove when sorted
            If Sorted Then
                'Remove value from array list
                Remove(Item(index))
            Else
                Throw New SPFException(6415)
            End If

        End Sub

        ''' <summary>
        ''' Sorts the list
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub Sort() Implements IObjectDictionary.Sort
            'Create a default comparer if none are defined
            If Comparer Is Nothing Then Comparer = New ClassComparer("IObject", "Name")

            'Sort the list
            OnSort()

        End Sub

        ''' <summary>
        ''' Creates a new comparer with defined sort on definition and property if none is defined, then sorts the list
        ''' </summary>
        ''' <param name="pstrInterface"></param>
        ''' <param name="pstrProperty"></param>
        ''' <remarks></remarks>
        Public Overridable Sub Sort(ByVal pstrInterface As String, ByVal pstrProperty As String) Implements IObjectDictionary.Sort
            'Create a default comparer if none are defined
            If Comparer Is Nothing Then Comparer = New ClassComparer(pstrInterface, pstrProperty)

            'Sort the list
            OnSort()

        End Sub

        ''' <summary>
        ''' Sort with defined comparer
        ''' </summary>
        ''' <param name="pobjComparer"></param>
        ''' <remarks></remarks>
        Public Overridable Sub Sort(ByVal pobjComparer As IComparer) Implements IObjectDictionary.Sort
            'Set comparer
            Comparer = pobjComparer

            'Sort the list
            OnSort()

        End Sub

        ''' <summary>
        ''' Remove all objects and entries
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub Clear() Implements IObjectDictionary.Clear
            'Clear the collection
            OnClear()

        End Sub

        ''' <summary>
        ''' returns true if the object is contained
        ''' </summary>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function Contains(ByVal value As IObject) As Boolean Implements IObjectDictionary.Contains
            ' Matches by obid, so a different instance with the same obid counts as contained.
            Return ContainsByObid(value.OBID)

        End Function

        ''' <summary>
        ''' returns true if the object is contained
        ''' </summary>
        ''' <param name="obid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function ContainsByObid(ByVal obid As String) As Boolean Implements IObjectDictionary.ContainsByObid
            ' obid must not be Nothing, because Hashtable.Contains rejects a null key.
            Return InnerOBIDDictionary.Contains(obid)

        End Function


        ''' <summary>
        ''' returns true if object is in collection
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function Contains(ByVal uid As String) As Boolean Implements IObjectDictionary.Contains
            ' True only when the first obid mapped to the uid resolves to a held object.
            Return Item(uid) IsNot Nothing

        End Function

        ''' <summary>
        ''' Returns the key at a given index of the dictionary
        ''' </summary>
        ''' <param name="index"></param>
        ''' <returns></returns>
        ''' <remarks>Returns nothing if no key is found</remarks>
        Public Function KeyOf(ByVal index As Integer) As String Implements IObjectDictionary.KeyOf
            Dim lintCurrentIndex As Integer
            Dim lobjObject As IObject
            Dim lobjEnumerator As IDictionaryEnumerator

            ' Sorted, the index must lie within the sort list, or ArrayList's indexer throws
            ' ArgumentOutOfRangeException. Unsorted, an index past the end returns Nothing.
            If Sorted Then
                'If collection is sorted  the GetObid and return it
                lobjObject = CType(InnerArrayList.Item(index), IObject)

                'Find the obid corresponding to this item
                lobjEnumerator = InnerOBIDDictionary.GetEnumerator
                While lobjEnumerator.MoveNext
                    ' Matched by reference, so a sort list entry counts only if the same instance
                    ' is a dictionary value. Each call walks the dictionary, and Nothing is
                    ' returned when no entry holds that instance.
                    If lobjEnumerator.Value Is lobjObject Then
                        Return CType(lobjEnumerator.Key, String)
                    End If
                End While
                lobjEnumerator = Nothing

            Else
                'If collection is unsorted then loop through until index is reached and return obid
                lintCurrentIndex = 0
                lobjEnumerator = InnerOBIDDictionary.GetEnumerator
                While lobjEnumerator.MoveNext
                    If lintCurrentIndex = index Then
                        Return CType(lobjEnumerator.Key, String)
                    End If

                    lintCurrentIndex += 1
                End While
                lobjEnumerator = Nothing

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Returns the index of the object
        ''' </summary>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IndexOf(ByVal value As IObject) As Integer Implements IObjectDictionary.IndexOf
            Dim lintCurrentIndex As Integer
            Dim lobjEnumerator As IDictionaryEnumerator

            ' Sorted, ArrayList.IndexOf compares with Equals. Unsorted, the walk compares by
            ' reference with Is. Both give -1 when nothing matches.
            If Sorted Then
                'If collection is sorted  then return index from array list
                Return InnerArrayList.IndexOf(value)

            Else
                'If collection is unsorted then loop through until the object is found and return its index
                lobjEnumerator = InnerOBIDDictionary.GetEnumerator
                While lobjEnumerator.MoveNext
                    If value Is lobjEnumerator.Value Then
                        Return lintCurrentIndex
                    End If

                    lintCurrentIndex += 1
                End While
                lobjEnumerator = Nothing

            End If

            Return -1

        End Function

        ''' <summary>
        ''' Returns the custom enumerator to the base ienumerator for object collection
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEnumerator() As IObjectEnumerator Implements IObjectDictionary.GetEnumerator
            ' Order follows the sort list when sorted and Hashtable bucket order otherwise. Bucket
            ' order is not insertion order and can change as objects are added or removed, so
            ' unsorted positions seen by Item(Integer), KeyOf and IndexOf hold only for the
            ' current contents. Changing the dictionary while an enumerator is in use makes its
            ' next MoveNext throw InvalidOperationException, so no loop over this enumerator may
            ' add or remove.
            If Sorted Then
                Return New ObjectEnumerator(InnerArrayList.GetEnumerator)
            Else
                Return New ObjectEnumerator(InnerOBIDDictionary.GetEnumerator)
            End If

        End Function

        ''' <summary>
        ''' Invalidates all property information stored in objects 
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub InValidate() Implements IObjectDictionary.InValidate
            Dim lobjEnumerator As IObjectEnumerator
            lobjEnumerator = Me.GetEnumerator
            While lobjEnumerator.MoveNext
                lobjEnumerator.Value.InValidate()
            End While
            lobjEnumerator = Nothing
        End Sub

        ''' <summary>
        ''' Determines the most recent property value for a consolidated set of objects and returns it as a seperate IProperty
        ''' </summary>
        ''' <param name="pstrPropertyDefUID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetLatestPropertyValueForConsolidatedSet(ByVal pstrPropertyDefUID As String) As ISmartAttribute Implements IObjectDictionary.GetLatestPropertyValueForConsolidatedSet
            ' Needs at least one object, since Item(0) on the empty sorted list throws
            ' ArgumentOutOfRangeException. The objects are ordered by LastUpdatedDate whatever
            ' comparer was set before. The closing sort goes back to that earlier comparer, or
            ' keeps the date order when there was none, and the dictionary stays sorted on return.
            Dim lobjProperty As Model.Property
            Dim lobjObject As IObject
            Dim lobjConsolidatedObject As IObject
            Dim lobjEnumerator As IObjectEnumerator
            Dim lobjInterface As Model.IInterface
            Dim lobjAttribute As ISmartAttribute
            Dim lstrPreviousValue As String
            Dim lobjPreviousComparer As IComparer = Comparer

            'sort most recent 1 st
            Sort(New ClassComparer("IObject", "LastUpdatedDate"))

            ' The first object in sorted order supplies the session and class definition of the
            ' locally created object.
            lobjObject = Item(0)
            lobjConsolidatedObject = Utilities.CreateObjectLocally(lobjObject.SPFSession, lobjObject.ClassDefinitionUID, "", "", "", "")
            lobjInterface = lobjConsolidatedObject.Interfaces.Item("IConsolidatedObject")
            lobjProperty = lobjInterface.Properties.Add(pstrPropertyDefUID, Model.ScopedByTypes.String)

            'loop through sorted collection adding the property to the object
            lstrPreviousValue = String.Empty
            lobjEnumerator = GetEnumerator()
            While lobjEnumerator.MoveNext()
                'get object and property value
                lobjObject = lobjEnumerator.Value
                ' An attribute value is compared with the previous one only when that previous
                ' value is non-empty, and an empty value clears it. Values "A", "A", "B" turn the
                ' property yellow and leave it as "B". Values "A", "", "B" never turn it yellow,
                ' because the empty value breaks the comparison. Objects without the attribute are
                ' skipped and do not reset the previous value. The property ends with the value of
                ' the last object carrying the attribute.
                lobjAttribute = lobjObject.Attributes(pstrPropertyDefUID)
                If Not lobjAttribute Is Nothing Then
                    'if property exists set value
                    lobjProperty.SetValue(lobjAttribute.DisplayValue)

                    'now if the value is different to the preveous value then set backcolour to framework yellow
                    If Not lstrPreviousValue = String.Empty _
                        And Not lstrPreviousValue = lobjAttribute.DisplayValue Then _
                        lobjProperty.BackColor = Drawing.Color.Yellow

                    lstrPreviousValue = lobjAttribute.DisplayValue
                End If

            End While
            lobjEnumerator = Nothing

            'sort back
            Sort(If(lobjPreviousComparer, Comparer))
            'return the orphaned framework property
            Return lobjProperty

        End Function

#Region "   IDictionary Methods "

        ''' <summary>
        ''' The key argument is not used. The object is filed under its own OBID, so a key that
        ''' differs from value.OBID has no effect.
        ''' </summary>
        Private Sub System_Collections_IDictionary_Add(ByVal key As Object, ByVal value As Object) Implements IDictionary.Add
            Add(CType(value, IObject))

        End Sub

        Private Sub System_Collections_IDictionary_Remove(ByVal key As Object) Implements IDictionary.Remove
            Remove(CStr(key))

        End Sub

        Private Function System_Collections_IDictionary_Contains(ByVal key As Object) As Boolean Implements System.Collections.IDictionary.Contains
            ' The key is matched as a UID here, through the String overload of Contains. The
            ' IDictionary indexer and IDictionary.Remove treat their key as an obid instead.
            Return Contains(CStr(key))

        End Function

        Private Function System_Collections_IDictionary_GetEnumerator() As IDictionaryEnumerator Implements System.Collections.IDictionary.GetEnumerator
            ' Always the Hashtable enumerator keyed by obid, even while sorted.
            Return InnerOBIDDictionary.GetEnumerator

        End Function

#End Region

#Region "   ICollection Methods "

        ''' <summary>
        ''' Dclares a type-safe interface which allows the contents of the collection to be tranmitted
        ''' to another reference type
        ''' </summary>
        ''' <param name="array"></param>
        ''' <param name="index"></param>
        ''' <remarks></remarks>
        Public Overloads Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
            ' Copies the Hashtable's DictionaryEntry pairs in Hashtable order, whatever Sorted is.
            ' array needs room for Count entries from index on.
            InnerOBIDDictionary.CopyTo(array, index)

        End Sub

        ''' <summary>
        ''' Returns the Enumerator for the objectdictionary
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
            ' For Each goes through here, so its elements are DictionaryEntry pairs (key obid,
            ' value object) while unsorted and the objects themselves while sorted. Use the Value
            ' of the IObjectEnumerator to get the object in both states.
            Return GetEnumerator()

        End Function

#End Region

#Region "   IList Methods "

        Private ReadOnly Property System_Collections_IList_IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
            Get
                ' Unsorted, the dictionary view is reported as fixed size. Sorted, the sort list's
                ' own flag is reported.
                If Sorted Then
                    'IF the list is sorted then simply return arrraylist's indicator
                    Return InnerArrayList.IsFixedSize
                Else
                    Return True
                End If

            End Get
        End Property

        Private ReadOnly Property System_Collections_IList_IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
            Get
                ' Unsorted, the dictionary view is reported as writable. Sorted, the sort list's
                ' own flag is reported.
                If Sorted Then
                    'IF the list is sorted then simply return arrraylist's indicator
                    Return InnerArrayList.IsReadOnly
                Else
                    Return False
                End If

            End Get
        End Property

        Private Function System_Collections_IList_IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
            Return IndexOf(CType(value, IObject))

        End Function

        Private Function System_Collections_IList_Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
            Return Contains(CType(value, IObject))

        End Function

        ''' <summary>
        ''' For an obid already held, Add does nothing, and the index returned is that of this
        ''' instance. That is -1 when a different instance holds the obid.
        ''' </summary>
        Private Function System_Collections_IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
            Add(CType(value, IObject))
            Return IndexOf(CType(value, IObject))

        End Function

        Private Sub System_Collections_IList_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
            Remove(CType(value, IObject))

        End Sub

        Private Sub System_Collections_IList_Clear() Implements System.Collections.IList.Clear
            Clear()

        End Sub

        ''' <summary>
        ''' Unlike RemoveAt, this path does not require Sorted. Unsorted, Item(index) follows
        ''' Hashtable order, so index must be below Count.
        ''' </summary>
        Private Sub System_Collections_IList_RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
            Remove(Item(index))

        End Sub

        Private Sub System_Collections_IList_Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
            ' Positional insertion is not offered through IList; Insert is the only path, and it
            ' needs the list sorted.
            Throw New NotSupportedException

        End Sub

#End Region

#Region "    Event Handling Methods "

        ''' <summary>
        ''' factory method for root creation 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>This function serves as the factory method to allow derived classes to alter creation of derived types from the object collection</remarks>
        Protected Overridable Function CreateDictionary() As IObjectDictionary
            ' Items(QueryTypes, Object) builds its results through this method, so an override
            ' changes their type.
            Return New ObjectDictionary(SPFSession)

        End Function

        ''' <summary>
        ''' OnInsert method raises the object on the caller, before making the internal changes, the system may instruct the underlying
        ''' implementation to prevent the addition of the object by some means and/or set some flags to instruct the underlying class what to do
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnInsert(ByVal value As IObject)
            'Does nothing for now

        End Sub

        ''' <summary>
        ''' Raises the item added event once an object has been inserted.
        ''' When this dictionary is a relation dictionary, the event is only raised if its parent exists and is not initialising
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnInsertComplete(ByVal value As IObject)
            Dim lobjParent As IObject
            Dim lintParentIsLoading As Integer

            If TypeOf Me Is IRelDictionary Then
                'if inserting into an end dictionary then check state of parent container
                lobjParent = CType(Me, IRelDictionary).Parent
                ' lintParentIsLoading is 0 when the relation dictionary has no parent or the
                ' parent is initialising. ItemAdded is then not raised, though the object has
                ' still been added.
                lintParentIsLoading = If(lobjParent Is Nothing OrElse lobjParent.IsInitialising, 0, 1)

                'admit only if the parent exists and is not initialising
                If lintParentIsLoading <> 0 Then RaiseEvent ItemAdded(Me, New BaseObjectEventArgs(value))

            Else
                'raise event
                RaiseEvent ItemAdded(Me, New BaseObjectEventArgs(value))

            End If
        End Sub

        ''' <summary>
        ''' OnRemove method raises the object on the caller, before making the internal changes, the system may instruct the underlying
        ''' implementation to prevent the removal of the object by some means and/or set some flags to instruct the underlying class what to do
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnRemove(ByVal value As IObject)
            'Does nothing for now

        End Sub

        ''' <summary>
        ''' Raises item removed event
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnRemoveComplete(ByVal value As IObject)
            'raise event
            RaiseEvent ItemRemoved(Me, New BaseObjectEventArgs(value))

        End Sub

        ''' <summary>
        ''' Implementation of a sort method, the underlying classes, arraylist and comparer manage the sorting.
        ''' If the list is not yet sorted, the objects are first copied into the inner arraylist, which is then sorted with the comparer
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnSort()
            ' With Comparer left as Nothing, ArrayList.Sort falls back to each element's
            ' IComparable implementation. That happens when Sorted is set to True, or
            ' Sort(IComparer) is given Nothing, before any comparer exists.
            Dim lobjEnumerator As IObjectEnumerator

            ' When already sorted, Add and Remove have kept the sort list in step with the
            ' dictionary, so the list is only re-sorted. When unsorted, the list may still hold
            ' stale entries from before Sorted was set to False or before a Clear, so it is
            ' emptied and refilled. GetEnumerator is called while mblnSorted is still False, so
            ' the refill reads the dictionary and not the list being rebuilt; mblnSorted must only
            ' be set after this step.
            If Not Sorted Then
                'Only transcribe the objects to the sort list if it isn't currently sorted
                InnerArrayList.Clear()

                'Populate sort list with the objects of the object list
                lobjEnumerator = Me.GetEnumerator()
                While lobjEnumerator.MoveNext
                    InnerArrayList.Add(lobjEnumerator.Value)
                End While
                lobjEnumerator = Nothing

            End If

            'Now sort arraylist
            InnerArrayList.Sort(Comparer)

            'set the boolean to true to indicate the current state of the objdict
            mblnSorted = True

        End Sub

        ''' <summary>
        ''' Implementation of a onclear method, clears the sort list, the obid dictionary and the uid mappings
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnClear()
            'Clear the sort list and the dictionary
            If Sorted Then InnerArrayList.Clear()
            ' The sort list is emptied only while sorted. When unsorted it is ignored by reads and
            ' rebuilt by the next OnSort. Clear raises no ItemRemoved events and keeps any stored
            ' structure.
            InnerOBIDDictionary.Clear()

            'Clear uid dictionary
            UIDToOBIDMappings.Clear()

        End Sub

#End Region

#Region "   Xml Node Creation "

        ''' <summary>
        ''' Implementation of method to transmit object collection to client
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetNode() As System.Xml.XmlNode Implements IObjectDictionary.GetNode
            Return GetNode(NodeOutputTypes.Normal)

        End Function

        ''' <summary>
        ''' Returns a node containing the necessary information for a server container create call. Used specifically for the save routine
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetNode(ByVal pstrContainerName As String) As XmlNode Implements IObjectDictionary.GetNode
            Return GetNode(pstrContainerName, NodeOutputTypes.Normal)

        End Function

        ''' <summary>
        ''' Default Implementation to get node
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetNode(ByVal ptypOutputTypes As NodeOutputTypes) As XmlNode Implements IObjectDictionary.GetNode
            Return GetNode("Container", ptypOutputTypes)

        End Function

        ''' <summary>
        ''' Returns a node containing the necessary information for a server container create call. Used specifically for the save routine
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetNode(ByVal pstrContainerName As String, ByVal ptypOutputTypes As NodeOutputTypes) As XmlNode Implements IObjectDictionary.GetNode
            Dim lnodContainer As XmlElement
            Dim lnodInsertTask As XmlElement
            Dim lnodUpdateTask As XmlElement
            Dim lobjEnumerator As IObjectEnumerator

            'Create the root node
            lnodContainer = SPFSession.SPFConnection.GeneralXMLDocument.CreateElement(pstrContainerName)
            ' These three attributes take the field defaults unless set, and are written for every
            ' output type.
            lnodContainer.SetAttribute("CompSchema", CompSchema)
            lnodContainer.SetAttribute("Scope", Scope)
            lnodContainer.SetAttribute("SoftwareVersion", SoftwareVersion)

            ' An output type not listed gives the container with its attributes and no objects.
            Select Case ptypOutputTypes
                Case NodeOutputTypes.Normal
                    'recurse through objects adding objects to sub-nodes
                    lobjEnumerator = Me.GetEnumerator
                    While lobjEnumerator.MoveNext
                        lnodContainer.AppendChild(SPFSession.SPFConnection.GeneralXMLDocument.ImportNode(lobjEnumerator.Value.GetNode, True))

                    End While
                    lobjEnumerator = Nothing

                Case NodeOutputTypes.InternalLoader
                    'Add in insert and update task children
                    lnodInsertTask = CType(lnodContainer.AppendChild(lnodContainer.OwnerDocument.CreateElement("Container")), XmlElement)
                    lnodInsertTask.SetAttribute("CreatesAndInstructionsOnly", "True")

                    lnodUpdateTask = CType(lnodContainer.AppendChild(lnodContainer.OwnerDocument.CreateElement("Container")), XmlElement)
                    lnodUpdateTask.SetAttribute("UpdatesOnly", "True")

                    'Recurse through objects adding objects to sub-nodes based ona  variety of criteria
                    lobjEnumerator = Me.GetEnumerator
                    While lobjEnumerator.MoveNext
                        'Get node based on object status
                        Select Case lobjEnumerator.Value.Status
                            Case Schema.Model.ObjectStatus.Created
                                lnodInsertTask.AppendChild(SPFSession.SPFConnection.GeneralXMLDocument.ImportNode(lobjEnumerator.Value.GetNode, True))

                            Case Else
                                lnodUpdateTask.AppendChild(SPFSession.SPFConnection.GeneralXMLDocument.ImportNode(lobjEnumerator.Value.GetNode, True))

                        End Select

                    End While
                    lobjEnumerator = Nothing

            End Select

            Return lnodContainer

        End Function

        ''' <summary>
        ''' Implementation of GetObjectsNode
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetObjectsNode() As System.Xml.XmlNode Implements IObjectDictionary.GetObjectsNode
            'Create a node containing the root objects
            Return GetObjectsNode("Objects")

        End Function

        ''' <summary>
        ''' Implementation of method to get objects into a node for delete or terminate calls
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetObjectsNode(ByVal pstrElementName As String) As System.Xml.XmlNode Implements IObjectDictionary.GetObjectsNode
            Dim lnodObjects As XmlNode
            Dim lxmlDoc As XmlDocument

            'Create a node containing the root objects
            lxmlDoc = New XmlDocument
            ' Each call uses a fresh XmlDocument. The element is not made its root, but its
            ' OwnerDocument is set, which GetObjectsAppendToNode needs for ImportNode.
            lnodObjects = lxmlDoc.CreateElement(pstrElementName)

            'Add the objects node and return it
            GetObjectsAppendToNode(lnodObjects)

            Return lnodObjects


        End Function

        ''' <summary>
        '''  Implementation of method to get objects into a node for delete or terminate calls
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Sub GetObjectsAppendToNode(ByVal pnodObjects As XmlNode) Implements IObjectDictionary.GetObjectsAppendToNode
            Dim lobjEnumerator As IObjectEnumerator

            lobjEnumerator = Me.GetEnumerator
            ' pnodObjects must have an OwnerDocument. An XmlDocument passed in directly has
            ' OwnerDocument Nothing.
            While lobjEnumerator.MoveNext
                'Append node to nodes node
                pnodObjects.AppendChild(pnodObjects.OwnerDocument.ImportNode(lobjEnumerator.Value.GetObjectNode, True))

            End While
            lobjEnumerator = Nothing

        End Sub

        ''' <summary>
        ''' returns the structured object collection as an xml node 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetStructuredObjectsNode() As XmlNode Implements IObjectDictionary.GetStructuredObjectsNode
            Dim lnodObjects As XmlNode
            Dim lxmlDoc As XmlDocument

            '----- We create a dummy xml doc just to get the root objects
            lxmlDoc = New XmlDocument
            ' Here the element is made the document root; GetStructure supplies the objects,
            ' building and storing a structure if none exists.
            lnodObjects = lxmlDoc.AppendChild(lxmlDoc.CreateElement("Objects"))

            'Add the objects node and return it
            OnGetStructuredObjectsNode(lnodObjects, GetStructure)

            Return lnodObjects

        End Function


        ''' <summary>
        ''' Auxialary method to get objects into a node
        ''' </summary>
        ''' <param name="pnodCurrentNode"></param>
        ''' <remarks></remarks>
        Private Sub OnGetStructuredObjectsNode(ByVal pnodCurrentNode As XmlNode, ByVal pobjObjects As StructuredObjectCollection)
            Dim lobjObject As StructuredObject
            Dim lnodCurrent As XmlElement
            Dim lobjEnumerator As IEnumerator
            Dim lstrKey As String
            Dim lstrValue As String
            Dim lEn As IDictionaryEnumerator

            'Add to root node an objects node for the children of this node and pass to the children new root node
            lobjEnumerator = pobjObjects.GetEnumerator()

            While lobjEnumerator.MoveNext()
                lobjObject = CType(lobjEnumerator.Current, StructuredObject)

                'Add child root node to node
                lnodCurrent = CType(pnodCurrentNode.AppendChild(pnodCurrentNode.OwnerDocument.CreateElement("Object")), XmlElement)
                ' OBID and DomainUID are set before the properties, so a property with either name
                ' overwrites them, because SetAttribute replaces an existing value. A property key
                ' that is not a valid XML name throws XmlException.
                lnodCurrent.SetAttribute("OBID", lobjObject.IObject.OBID)
                lnodCurrent.SetAttribute("DomainUID", lobjObject.IObject.DomainUID)

                'copy the properties as attributes
                lEn = lobjObject.Properties.GetEnumerator()
                While lEn.MoveNext
                    lstrKey = CStr(lEn.Key)
                    lstrValue = CStr(lEn.Value)
                    lnodCurrent.SetAttribute(lstrKey, lstrValue)
                End While
                lEn = Nothing

                ' Recurses once per nesting level, so the XML is as deep as the structure's
                ' Children.
                OnGetStructuredObjectsNode(lnodCurrent, CType(lobjObject.Children, StructuredObjectCollection))

            End While
            lobjEnumerator = Nothing

        End Sub


        ''' <summary>
        ''' Sets the raw delivered SST Structure
        ''' </summary>
        ''' <param name="Value"></param>
        ''' <remarks></remarks>
        Public Sub SetStructure(ByVal value As StructuredObjectCollection) Implements IObjectDictionary.SetStructure
            ' Passing Nothing makes the next GetStructure build a fresh structure from the current
            ' objects.
            Me.mobjStructure = value

        End Sub

        ''' <summary>
        ''' Gets the structure of the objects, using the default column set if no structure has been set
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetStructure() As StructuredObjectCollection Implements IObjectDictionary.GetStructure
            ' With no stored structure, one is built with the CS_SPFObject column set and stored.
            If mobjStructure Is Nothing Then
                Return GetStructure("CS_SPFObject")
            Else
                Return mobjStructure
            End If

        End Function

        ''' <summary>
        ''' Gets the structure of the objects.
        ''' If no structure has been set, a new one is built from the objects of this dictionary with the given column set
        ''' </summary>
        ''' <param name="pstrColumnSetUID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetStructure(ByVal pstrColumnSetUID As String) As StructuredObjectCollection Implements IObjectDictionary.GetStructure
            ' The column set matters only when no structure is stored. Once built, the structure
            ' is kept and returned for any column set until SetStructure replaces it;
            ' GetStructure("X") followed by GetStructure("Y") returns the X structure. Add, Remove
            ' and Clear do not reset it, so objects added later are not in it.
            Dim lobjStructure As StructuredObjectCollection
            Dim lobjObject As IObject
            Dim lobjEnumerator As IObjectEnumerator

            'get the reference to the raw structure response
            If mobjStructure Is Nothing Then
                'create the new collection of structured objects from this objdict
                lobjStructure = New StructuredObjectCollection(Me, pstrColumnSetUID)
                'loop through this objdictionary adding them to the collection
                lobjEnumerator = Me.GetEnumerator
                While lobjEnumerator.MoveNext
                    lobjObject = lobjEnumerator.Value
                    lobjStructure.Add(lobjObject)
                End While
                lobjEnumerator = Nothing

                'store the new structure
                SetStructure(lobjStructure)

                'return the new structure
                Return lobjStructure

            Else
                'original structure exists so return it
                Return mobjStructure
            End If

        End Function

        ''' <summary>
        ''' Implementation of ExpandGraphDef method including the relations in the results
        ''' </summary>
        ''' <param name="pstrGraphDefName"></param>
        ''' <param name="pstrColumnSetName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExecuteGraphDef( _
                    ByVal pstrGraphDefName As String, _
                    ByVal pstrColumnSetName As String) _
                    As StructuredObjectCollection

            Return ExecuteGraphDef(pstrGraphDefName, pstrColumnSetName, True)

        End Function


        ''' <summary>
        ''' Implementation of ExpandGraphDef method
        ''' </summary>
        ''' <param name="pstrGraphDefName"></param>
        ''' <param name="pstrColumnSetName"></param>
        ''' <param name="pblnIncludeRelsInResults"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExecuteGraphDef( _
                    ByVal pstrGraphDefName As String, _
                    ByVal pstrColumnSetName As String, _
                    ByVal pblnIncludeRelsInResults As Boolean) _
                    As StructuredObjectCollection

            Return ExecuteGraphDef(pstrGraphDefName, pstrColumnSetName, pblnIncludeRelsInResults, False)

        End Function

        ''' <summary>
        ''' Implementation of ExpandGraphDef method
        ''' </summary>
        ''' <param name="pstrGraphDefName"></param>
        ''' <param name="pstrColumnSetName"></param>
        ''' <param name="pblnIncludeRelsInResults"></param>
        ''' <param name="pblnDocsByPassShowingVersion"></param>
        ''' <returns></returns>
        ''' <remarks>Sends an ExpandGraphDef request for the objects of this dictionary and returns the structure of the returned container</remarks>
        Public Function ExecuteGraphDef( _
                    ByVal pstrGraphDefName As String, _
                    ByVal pstrColumnSetName As String, _
                    ByVal pblnIncludeRelsInResults As Boolean, _
                    ByVal pblnDocsByPassShowingVersion As Boolean) As StructuredObjectCollection

            Dim lobjRequest As ServerRequest
            Dim lxmlResponse As XmlDocument

            '----- We create so request to execute the graphdefinition for the objects
            lobjRequest = New ServerRequest(SPFSession, "ExpandGraphDef")
            ' The objects are listed through GetObjectNode, the same form Delete and Terminate
            ' send.
            lobjRequest.AddQueryElement(GetObjectsNode())
            lobjRequest.AddQueryElement("GraphDefName", pstrGraphDefName)
            ' Boolean.ToString writes "True" or "False". IncludeRelsInResults is always sent, and
            ' DocsByPassShowingVersion only when it is True.
            lobjRequest.AddQueryElement("IncludeRelsInResults", pblnIncludeRelsInResults.ToString)

            If pblnDocsByPassShowingVersion = True Then
                lobjRequest.AddQueryElement("DocsByPassShowingVersion", pblnDocsByPassShowingVersion.ToString)
            End If

            '----- If the column set name is given then just assign it otherwise use the default one
            If pstrColumnSetName.Length > 0 Then
                ' pstrColumnSetName must not be Nothing, since its Length is read first; an empty
                ' name leaves the element out.
                lobjRequest.AddQueryElement("ColumnSetName", pstrColumnSetName)

            End If
            '----- Execute the request
            lobjRequest.Execute()

            '----- We get the response and return an structured objects collection
            lxmlResponse = lobjRequest.Response
            ' Only the first Container element of the response is instantiated, and its structure
            ' is returned.
            Return SPFSession.InstantiateContainer(lxmlResponse.GetElementsByTagName("Container").Item(0)).GetStructure()

        End Function

        ''' <summary>
        ''' Expands a relationship using only the relations already held by the client objects of this container
        ''' </summary>
        ''' <param name="pstrPathDefn"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExpandRelationClientOnly(ByVal pstrPathDefn As String) As IObjectDictionary Implements IObjectDictionary.ExpandRelationClientOnly
            Dim lobjRelDict As ObjectDictionary
            Dim lobjContainer As IRelDictionary
            Dim lstrRelDefName As String
            Dim lobjEnumerator As IObjectEnumerator

            lobjRelDict = New ObjectDictionary(SPFSession)

            ' The text before the first underscore is the relation definition name, so "RelX_12"
            ' gives "RelX". A path with no underscore makes IndexOf return -1, and Substring then
            ' throws ArgumentOutOfRangeException.
            lstrRelDefName = pstrPathDefn.Substring(0, pstrPathDefn.IndexOf("_"c))


            'Get relations from client object and add to relation dictionary
            lobjContainer = Nothing


            lobjEnumerator = Me.GetEnumerator
            While lobjEnumerator.MoveNext
                ' A path containing "_12" anywhere reads each object's End1 relationships; any
                ' other path reads End2.
                If pstrPathDefn.Contains("_12") Then
                    'If the batch includes an end 2 relationships of this object
                    lobjContainer = lobjEnumerator.Value.GetEnd1Relationships.GetRels(lstrRelDefName, ExpandRelationSource.Client)

                Else
                    'If the batch includes an end 1 relatiinships of this object
                    lobjContainer = lobjEnumerator.Value.GetEnd2Relationships.GetRels(lstrRelDefName, ExpandRelationSource.Client)

                End If
                'add the relations found, if any
                If CType(lobjContainer, ICollection).Count > 0 Then
                    ' The container from GetRels must implement ICollection for the count above.
                    ' AddRange skips obids already gathered, so a relation reached from two
                    ' objects appears once.
                    lobjRelDict.AddRange(lobjContainer)
                End If


            End While
            lobjEnumerator = Nothing

            'Returns collection of relations
            Return lobjRelDict

        End Function

        Public Function ExpandRelation( _
                ByVal pstrPathDefn As String, _
                Optional ByVal pstrColumnSetName As String = "", _
                Optional ByVal pobjContainer As IObjectDictionary = Nothing) As IObjectDictionary Implements IObjectDictionary.ExpandRelation

            Return SPFSession.ExpandRelation(Me, pstrPathDefn, pstrColumnSetName, pobjContainer)

        End Function


#End Region

#Region "   Enumerator Object "

        ''' <summary>
        ''' Enumerator class which wraps the inner enumerators and returns objects instead of obids
        ''' </summary>
        ''' <remarks></remarks>
        Friend Class ObjectEnumerator
            Implements IObjectEnumerator

            ''' <summary>
            ''' Member private variable holding the safe enumerator, this objectenumerator is now the standard with the objectdictionary
            ''' </summary>
            ''' <remarks></remarks>
            Private mobjEnumerator As IEnumerator

            ''' <summary>
            ''' Overloaded Constructor
            ''' </summary>
            ''' <param name="pobjEnumerator"></param>
            ''' <remarks></remarks>
            Friend Sub New(ByVal pobjEnumerator As IEnumerator)
                MyBase.New()

                'set local variable
                mobjEnumerator = pobjEnumerator

            End Sub

            ''' <summary>
            ''' Implementation of a property that returns the object
            ''' returns the current object
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property Value() As IObject Implements IObjectEnumerator.Value
                Get
                    ' Unsorted enumeration wraps the Hashtable enumerator, whose entries are
                    ' DictionaryEntry pairs, so the object is their Value. Sorted enumeration
                    ' wraps the ArrayList enumerator, whose Current is already the object.
                    If TypeOf mobjEnumerator Is IDictionaryEnumerator Then
                        'Value will contain the object
                        Return CType(CType(mobjEnumerator, IDictionaryEnumerator).Value, IObject)

                    Else
                        'Return object from array list 
                        Return CType(mobjEnumerator.Current, IObject)

                    End If
                End Get

            End Property

            ''' <summary>
            ''' Returns the current object, the same as Value.
            ''' Get only--- no setter
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property Current() As Object Implements IEnumerator.Current
                Get
                    ' Gives the object, sorted or not, so For Each yields the objects.
                    Return Me.Value

                End Get

            End Property

            ''' <summary>
            ''' Increments the enumerator position
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                Return mobjEnumerator.MoveNext

            End Function

            ''' <summary>
            ''' resets the enumerator index to -1
            ''' </summary>
            ''' <remarks></remarks>
            Public Sub Reset() Implements IEnumerator.Reset
                mobjEnumerator.Reset()

            End Sub

        End Class

#End Region

    End Class

End Namespace
