Imports System.Collections.Generic
Imports SPF.SmartComponentModel
Imports SPF.Client.Schema.[Interface]
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Model

Namespace Schema.Collection
	''' <summary>
	''' provide (read-only) typed access to the structure of a given <see cref="SPF.Client.Schema.Model.StructuredObject">StructuredObject</see>
	''' </summary>
	Public Class StructuredObjectCollection
		Inherits System.Collections.CollectionBase
		Implements ISmartComponentCollection

		Private mobjParent As StructuredObject 'the parent structured object (when of level > 0)
		Private mstrColumnSetUID As String 'defines the key properties to populate when retrieving explanded structured objects
		Private mobjContainer As IObjectDictionary 'the objectdictionary this structure is relative to -it is required to perform additional operations on the objects in the structure (this reference is not dereferenced by the destructor) - mobjcontainer can be nothing for quick use Structure (e.g.Query Results)
		Private mobjSession As SPFSession

		''' <param name="pobjContainer">the object dictionary this structure is relative to</param>
		''' <param name="pstrColumnSetUID">the column set used to create the structure</param>
		Public Sub New(ByVal pobjContainer As IObjectDictionary, ByVal pstrColumnSetUID As String)
			MyBase.New()
			mobjContainer = pobjContainer
			' Registers this structure with the container, so pobjContainer must not be Nothing.
			' The session is taken from the container as well.
			mobjContainer.SetStructure(Me)
			mobjSession = pobjContainer.SPFSession
			mstrColumnSetUID = pstrColumnSetUID
		End Sub

		''' <param name="pobjParent">the parent supporting the items in this collection</param>
		Public Sub New(ByVal pobjParent As StructuredObject)
			MyBase.New()
			mobjSession = pobjParent.SPFSession
			mobjParent = pobjParent
		End Sub

		''' <param name="pstrColumnSetUID">the column set used to create the structure</param>
		Public Sub New(ByVal pstrColumnSetUID As String)
			' No session or container is set, so SPFSession and Container return Nothing.
			Me.New()
			mstrColumnSetUID = pstrColumnSetUID
		End Sub

		''' <summary>
		''' This contructor is used for deserialisation and should not be used in coded by the developer
		''' </summary>
		Public Sub New()
			MyBase.New()

		End Sub

		''' <summary>
		''' returns the parent of this collection
		''' </summary>
		Public ReadOnly Property Parent() As StructuredObject
			Get
				Return mobjParent
			End Get
		End Property

		Public ReadOnly Property SPFSession() As SPFSession
			Get
				Return mobjSession
			End Get
		End Property

		Public ReadOnly Property ColumnSetUID() As String
			Get
				Return mstrColumnSetUID
			End Get
		End Property

		''' <summary>
		''' Gets the Object colleciton of the structured object
		''' </summary>
		Public ReadOnly Property Container() As IObjectDictionary
			Get
				Return mobjContainer
			End Get
		End Property

		Default Public ReadOnly Property Item(ByVal index As Integer) As StructuredObject
			Get
				Return CType(Me.InnerList(index), StructuredObject)
			End Get
		End Property

		''' <summary>
		''' return a structuredobject using the name of a object as key
		''' </summary>
		''' <param name="name">the name or alias of the object to retreive</param>
		Default Public ReadOnly Property Item(ByVal name As String) As StructuredObject
			Get
				' Searches only this level, not the children, and returns the first match or
				' Nothing.
				Dim intIndex As Integer
				For intIndex = 0 To Me.InnerList.Count - 1 Step 1
					If (CType(Me.InnerList(intIndex), StructuredObject)).IObject.Name = name Then
						Return CType(Me.InnerList(intIndex), StructuredObject)
					End If
				Next
				Return Nothing
			End Get
		End Property

		Private ReadOnly Property ISmartComponentCollection_Item(ByVal index As Integer) As ISmartComponent Implements ISmartComponentCollection.Item
			Get
				Return Me.Item(index)
			End Get
		End Property

		Private ReadOnly Property ISmartComponentCollection_Item(ByVal name As String) As ISmartComponent Implements ISmartComponentCollection.Item
			Get
				Return Me.Item(name)
			End Get
		End Property

		''' <summary>
		''' extend XMLdocument to include a column set
		''' </summary>
		''' <param name="pobjObject">Contains the data to be added</param>
		Public Sub Add(ByVal pobjObject As IObjectDictionary)
			' Each object is wrapped as a new StructuredObject at this level, in enumeration
			' order, with no duplicate check.
			Dim objEnumerator As IObjectEnumerator = pobjObject.GetEnumerator

			Do While objEnumerator.MoveNext
				Me.Add(objEnumerator.Value)
			Loop
			objEnumerator = Nothing
		End Sub

		Public Function Add(ByVal pobjObject As IObject) As StructuredObject
			Dim objNewItem As StructuredObject = New StructuredObject(Me, pobjObject)
			Add(objNewItem)
			Return objNewItem
		End Function

		Public Function Add(ByVal pobjDisplayObject As StructuredObject) As Integer 'returns the index of the created objdisplay object
			Return Me.List.Add(pobjDisplayObject)
		End Function

		Public Overloads Sub Remove(ByVal pobjDisplayObject As StructuredObject)
			Me.List.Remove(pobjDisplayObject)
		End Sub

		''' <summary>
		''' return the root structuredobjectcollection
		''' </summary>
		''' <returns>the top most structuredobjectcollection</returns>
		Friend Function GetTop() As StructuredObjectCollection
			Dim objCurrent As StructuredObjectCollection = Me
			' Stops at the first collection without a parent StructuredObject; collections built
			' without one are roots.
			While Not objCurrent.Parent Is Nothing
				objCurrent = objCurrent.Parent.ParentCollection
			End While
			Return objCurrent
		End Function

		''' <summary>
		''' for a given structuredobject using a starting reference within the structure (pobjstartingobject) and an edge definition name,
		''' return a collection of objects located at the end of the edge
		''' </summary>
		''' <param name="pobjStartingObject">tghe starting point within the structure</param>
		''' <param name="pstrGraphEdgeName">the name of the edge denition to search along</param>
		''' <returns>a collection of objects found at the defined location / empty if nothing found</returns>
		''' <remarks>TAKE NOTE of the use of the term pobjStartingObject versus pobjStructuredObject!!</remarks>
		Public Function GetObjectsAtGraphEdge(ByVal pobjStartingObject As IObject, ByVal pstrGraphEdgeName As String) As IObjectDictionary
			Dim colObjects As ObjectDictionary = New ObjectDictionary(SPFSession)
			Dim objStructuredObject As StructuredObject = Nothing

			' Only this level is searched, and OBIDs are compared exactly. Unlike FindItemByOBID
			' there is no recursion and no case folding, so a start object deeper in the tree
			' gives an empty result.
			For Each objLoopSO As StructuredObject In Me
				If objLoopSO.IObject.OBID = pobjStartingObject.OBID Then
					objStructuredObject = objLoopSO
					Exit For
				End If
			Next

			If Not objStructuredObject Is Nothing Then
				OnGetObjectsAtGraphEdge(colObjects, objStructuredObject, pstrGraphEdgeName)
			End If

			Return colObjects
		End Function

		''' <summary>
		''' for a given structuredobject using a reference within the structure (pobjstructuredobject) and an edge definition name,
		''' return a collection of objects located at the end of the edge
		''' </summary>
		''' <param name="pobjStartingObject">the starting point within the structure. If <see langword="nothing">nothing</see> then the returned collection is empty</param>
		''' <param name="pstrGraphEdgeName">the name of the edge denition to search along</param>
		Public Function GetObjectsAtGraphEdge(ByVal pobjStartingObject As StructuredObject, ByVal pstrGraphEdgeName As String) As IObjectDictionary
			Dim colObjects As ObjectDictionary = New ObjectDictionary(SPFSession)
			If Not pobjStartingObject Is Nothing Then
				OnGetObjectsAtGraphEdge(colObjects, pobjStartingObject, pstrGraphEdgeName)
			End If
			Return colObjects
		End Function

		''' <summary>
		''' Walks pobjBase and then all of its children recursively. A node under a "Rel" object is
		''' added when that relationship's EdgeAlias equals the edge name. Otherwise, if the node is
		''' not a Rel itself and its own EdgeAlias matches, the parent Rel is added instead. A
		''' top-level node is added only when the edge name starts with "+".
		''' </summary>
		Private Sub OnGetObjectsAtGraphEdge(ByRef pcolObjectsAtEdge As ObjectDictionary, ByVal pobjBase As StructuredObject, ByVal pstrGraphEdgeName As String)
			''' We have to find out the location of the object sprecified
			''' An object   could be (a) At the start of the relationship (+), (b) Opposite of (a), (c) At the end of the relationship (-), (d) Opposite of (c)
			''' (c) and (d) can be directly fetched in the structure if a scenario is encountered like. x-, y+.

			''' Check if the String passed in is that of the Relationship alias. If yes then include the object which is the Base Connection.
			If Not pobjBase.ParentCollection.Parent Is Nothing Then
				If pobjBase.ParentCollection.Parent.IObject.ClassDefinitionUID = "Rel" Then
					If CType(pobjBase.ParentCollection.Parent.Properties("EdgeAlias"), String) = pstrGraphEdgeName Then
						pcolObjectsAtEdge.Add(pobjBase.IObject)
					ElseIf Not pobjBase.IObject.ClassDefinitionUID = "Rel" AndAlso Not CType(pobjBase.Properties("EdgeAlias"), String) = "" Then
						If CType(pobjBase.Properties("EdgeAlias").ToString, String) = pstrGraphEdgeName Then
							pcolObjectsAtEdge.Add(pobjBase.ParentCollection.Parent.IObject)
						End If
					End If
				End If

				'---- process all children recursively
			Else
				' The edge name must contain at least one non-blank character, or Substring throws
				' here.
				If pstrGraphEdgeName.Trim.Substring(0, 1) = "+" Then
					pcolObjectsAtEdge.Add(pobjBase.IObject)
				End If
			End If
			' Children are always visited, whether or not this node matched or its parent is a
			' Rel.
			For Each objChild As StructuredObject In pobjBase.Children
				OnGetObjectsAtGraphEdge(pcolObjectsAtEdge, objChild, pstrGraphEdgeName)
			Next

		End Sub

		''' <summary>
		''' return a reference to a structuredobject with the objectID of pobjitem
		''' </summary>
		''' <param name="pobjItem">the object (of type IObject) to search for within the structure</param>
		''' <returns>if not nothing then a valid reference to the object to be found within the structure or nothing otherwise</returns>
		Public Function FindItemInStructure(ByVal pobjItem As IObject) As StructuredObject
			' Unlike FindItemByOBID, a Nothing item throws here instead of returning Nothing.
			If pobjItem Is Nothing Then
				Throw New System.ArgumentNullException("Item to find is nothing")
			Else
				Return Me.FindItemByOBID(pobjItem.OBID)
			End If
		End Function

		''' <summary>
		''' find and return a reference to the structuretobject (recursively) - return nothing if not found
		''' </summary>
		''' <param name="pstrOBID">the OBID to search for within the structure</param>
		Public Function FindItemByOBID(ByVal pstrOBID As String) As StructuredObject
			If Not String.IsNullOrWhiteSpace(pstrOBID) Then
				pstrOBID = pstrOBID.Trim

				Dim curObject As StructuredObject
				Dim oSO As StructuredObject

				'Loop through each item, searching its children recursively
				For Each curObject In Me.InnerList
					' Compares the trimmed OBID case-insensitively and searches depth-first. A
					' node is checked before its children, and the first match wins.
					If String.Compare(curObject.IObject.OBID, pstrOBID, True) = 0 Then
						Return curObject
					Else
						If curObject.Children.Count > 0 Then
							' Children must be a StructuredObjectCollection or this cast throws.
							oSO = CType(curObject.Children, StructuredObjectCollection).FindItemByOBID(pstrOBID)
							If Not oSO Is Nothing Then
								Return oSO
							End If
						End If
					End If
				Next
			End If
			Return Nothing
		End Function

		Public Function FlattenToDictionaryByOBID() As System.Collections.Generic.IDictionary(Of String, StructuredObject)
			' Keys are OBIDs compared case-sensitively by the default comparer, unlike
			' FindItemByOBID. When an OBID occurs more than once, the first one met in depth-first
			' order is kept.
			Dim objDictionary As New System.Collections.Generic.Dictionary(Of String, StructuredObject)
			If Me.Count > 0 Then
				AddToDictionary(objDictionary, Me)
			End If
			Return objDictionary
		End Function

		''' <summary>
		''' Every item must be a StructuredObject, or the For Each cast throws.
		''' </summary>
		Private Shared Sub AddToDictionary(ByVal pobjDictionary As IDictionary(Of String, StructuredObject), ByVal pobjItems As ISmartComponentCollection)
			If (Not pobjDictionary Is Nothing) AndAlso (Not pobjItems Is Nothing) AndAlso (pobjItems.Count > 0) Then
				For Each item As StructuredObject In pobjItems
					AddToDictionary(pobjDictionary, item)
				Next
			End If
		End Sub

		Private Shared Sub AddToDictionary(ByVal pobjDictionary As IDictionary(Of String, StructuredObject), ByVal pobjItems As StructuredObjectCollection)
			If (Not pobjDictionary Is Nothing) AndAlso (Not pobjItems Is Nothing) AndAlso (pobjItems.Count > 0) Then
				For Each item As StructuredObject In pobjItems
					AddToDictionary(pobjDictionary, item)
				Next
			End If
		End Sub

		Private Shared Sub AddToDictionary(ByVal pobjDictionary As IDictionary(Of String, StructuredObject), ByVal pobjItem As StructuredObject)
			If (Not pobjDictionary Is Nothing) AndAlso (Not pobjItem Is Nothing) Then
				Dim strKey As String = pobjItem.IObject.OBID
				' Skipping keys that already exist keeps the first occurrence instead of throwing
				' on duplicates.
				If Not pobjDictionary.ContainsKey(strKey) Then
					pobjDictionary.Add(strKey, pobjItem)
				End If
				If (Not pobjItem.Children Is Nothing) AndAlso (pobjItem.Children.Count > 0) Then
					AddToDictionary(pobjDictionary, pobjItem.Children)
				End If
			End If
		End Sub
	End Class
End Namespace
