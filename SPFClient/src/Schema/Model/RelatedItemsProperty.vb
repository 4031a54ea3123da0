' Models a multi-valued relationship property that is shown and edited through a CheckedListBox.
' OnGetRelatedItems gathers the currently related objects in three stages: client-side
' relationships of the definition on the chosen end; if there are none, either a walk along the
' path definitions from the original source or the original items; and, for a replaced value that
' is still empty, an automatic expansion. Populate lists those objects checked, followed by the
' remaining pick-list entries unchecked. SetValue turns each check change into removing, restoring
' or creating a relationship. The path walk can move the source object, the end flag and the last
' path step, and SetValue reads all three afterwards.
Option Explicit On
Option Strict On

Imports System.Windows.Forms

Namespace Schema.Model
    ''' <summary>
    ''' Creates relationship from the Proxy source object to another over a given Rel Definition
    ''' </summary>
    Public Class RelatedItemsProperty
        Inherits SPF.Client.Schema.Model.Property

        ''' <summary>
        ''' Interface definition whose items make up the pick list.
        ''' </summary>
        Private mstrTargetInterfaceDef As String = ""
        ''' <summary>
        ''' When True, the source is End1 and the related objects are the End2 ends; when False, the
        ''' reverse. A path step containing "_12" also sets it to True.
        ''' </summary>
        Private mblnExpandEnd1s As Boolean = False
        ''' <summary>
        ''' Relationship definition whose relationships are read. Its UID is also the default
        ''' definition for new relationships.
        ''' </summary>
        Private mobjRelDef As SPF.Client.Schema.Interface.IRelDef = Nothing
        ''' <summary>
        ''' Object whose relationships are read and changed. The path walk may move it to the common
        ''' object of the path.
        ''' </summary>
        Private mobjSourceObject As SPF.Client.Schema.Interface.IObject = Nothing
        ''' <summary>
        ''' The source object given at construction. The path walk always starts here, while
        ''' mobjSourceObject moves on to the common object of the path.
        ''' </summary>
        Private mobjOrigSourceObject As SPF.Client.Schema.Interface.IObject = Nothing
        ''' <summary>
        ''' Original relationships. They are used only to copy the first one's ContainerID onto new
        ''' relationships.
        ''' </summary>
        Private mobjRels As SPF.Client.Schema.Collection.IRelDictionary = Nothing
        ''' <summary>
        ''' Fallback related items used when no relationships are found and the path is short. It is
        ''' never Nothing after construction.
        ''' </summary>
        Private mobjOrigItems As SPF.Client.Schema.Collection.IObjectDictionary = Nothing
        ''' <summary>
        ''' Pick list cache, sorted by name when it is first loaded.
        ''' </summary>
        Private mobjEntries As SPF.Client.Schema.Collection.IObjectDictionary = Nothing
        ''' <summary>
        ''' Set by the shorter constructor. It enables the final automatic-expansion fallback in
        ''' OnGetRelatedItems.
        ''' </summary>
        Private mblnReplacedValue As Boolean = False
        ''' <summary>
        ''' True while Populate fills the list, so that SetValue ignores the check events raised
        ''' during filling.
        ''' </summary>
        Private mblnIsLoading As Boolean = False
        ''' <summary>
        ''' Maps the OBID of an unchecked object to the OBID of the delete instruction queued for
        ''' its relationship.
        ''' </summary>
        Private mobjDeletedRelsLookup As System.Collections.Hashtable = New System.Collections.Hashtable
        ''' <summary>
        ''' Maps a delete instruction OBID to the relationship object it retires, so a re-check can
        ''' put that relationship back. It gains and loses entries together with
        ''' mobjDeletedRelsLookup.
        ''' </summary>
        Private mobjDeletedRelsKeyedByDeleteInstOBID As System.Collections.Hashtable = New System.Collections.Hashtable
        ''' <summary>
        ''' Path steps. A step starting with "END" takes relationship ends; any other step names a
        ''' relationship expansion.
        ''' </summary>
        Private marrPathDefs() As String
        ''' <summary>
        ''' Last non-END path step. SetValue uses its text before the first "_" as the relationship
        ''' definition UID.
        ''' </summary>
        Private mstrLastPathDefn As String

        ''' <summary>
        ''' Builds the property without original relationships or items, marking it as replaced. The
        ''' end flag is passed in as the expand flag.
        ''' </summary>
        Public Sub New(ByVal pstrPropertyDefinitionUID As String, _
            ByVal pstrTargetInterfaceDef As String, _
            ByVal pblnIsEnd1OfRelationship As Boolean, _
            ByVal pobjRelDef As SPF.Client.Schema.Interface.IRelDef, _
                       ByVal pobjSource As SPF.Client.Schema.Interface.IObject, ByVal parrPathDefs() As String)
            Me.New(pstrPropertyDefinitionUID, pstrTargetInterfaceDef, pblnIsEnd1OfRelationship, pobjRelDef, pobjSource, Nothing, Nothing, parrPathDefs)
            mblnReplacedValue = True
        End Sub

        Public Sub New(ByVal pstrPropertyDefinitionUID As String, _
            ByVal pstrTargetInterfaceDef As String, _
                ByVal pblnExpandEnd1s As Boolean, _
                       ByVal pobjRelDef As SPF.Client.Schema.Interface.IRelDef, _
                       ByVal pobjSource As SPF.Client.Schema.Interface.IObject, _
            ByVal pobjOrigRels As SPF.Client.Schema.Collection.IRelDictionary, _
             ByVal pobjOrigItems As SPF.Client.Schema.Collection.IObjectDictionary,
            ByVal parrPathDefs() As String)
            MyBase.New(pstrPropertyDefinitionUID, ScopedByTypes.Enum)
            Me.mstrTargetInterfaceDef = pstrTargetInterfaceDef

            mblnExpandEnd1s = pblnExpandEnd1s
            mobjRelDef = pobjRelDef
            Me.mobjSourceObject = pobjSource
            Me.mobjOrigSourceObject = pobjSource
            Me.mobjRels = pobjOrigRels
            Me.mobjOrigItems = pobjOrigItems
            marrPathDefs = parrPathDefs
            ' Guarantees a dictionary for the count check in OnGetRelatedItems. The source must
            ' not be Nothing, since its session is read here.
            If mobjOrigItems Is Nothing Then
                mobjOrigItems = New SPF.Client.Schema.Collection.ObjectDictionary(mobjSourceObject.SPFSession)
            End If
        End Sub

        Public ReadOnly Property TargetInterfaceDef() As String
            Get
                Return Me.mstrTargetInterfaceDef
            End Get
        End Property

        ''' <summary>
        ''' Joins the display values of the same property definition on each related item. For
        ''' example, items showing "A" and "B" give "A, B", and no items give an empty string. The
        ''' getter ignores whatever the setter stored in the base class.
        ''' </summary>
        Public Overrides Property DisplayValue As String
            Get
                Dim objCollection As SPF.Client.Schema.Collection.IObjectDictionary
                Dim strResults As String = ""
                objCollection = Me.OnGetRelatedItems()
                Dim objEnumerator As SPF.Client.Schema.Collection.IObjectEnumerator = objCollection.GetEnumerator()
                Do While objEnumerator.MoveNext()
                    If strResults.Length = 0 Then
                        strResults = objEnumerator.Value.Attributes(PropertyDefinitionUID).DisplayValue
                    Else
                        strResults = strResults + ", " + objEnumerator.Value.Attributes(PropertyDefinitionUID).DisplayValue
                    End If

                Loop
                objEnumerator = Nothing
                Return strResults
            End Get
            Set(value As String)
                MyBase.DisplayValue = value
            End Set
        End Property

        ''' <summary>
        ''' Walks the path recursively from pintCnt, applying one step per call. An "END" step
        ''' collects End1 of each relationship when the step contains "1", otherwise End2. Any other
        ''' step records the first item of the current set as the source and expands the set
        ''' client-side. The step after the last one applied is never applied: with four entries,
        ''' indexes 0 to 2 are applied and the result of index 2 is returned.
        ''' </summary>
        Private Function OnPartExpandColumnItemForRels(ByVal pobjItems As SPF.Client.Schema.Collection.IObjectDictionary, ByVal parrPathDefs() As String, ByRef pintCnt As Integer) As SPF.Client.Schema.Collection.IObjectDictionary
            Dim objItemCollection As SPF.Client.Schema.Collection.IObjectDictionary = Nothing
            Dim objRet As New SPF.Client.Schema.Collection.ObjectDictionary(mobjSourceObject.SPFSession)
            Dim strPathDef As String
            strPathDef = parrPathDefs(pintCnt)
            If strPathDef.ToUpper.StartsWith("END") Then
                objItemCollection = New SPF.Client.Schema.Collection.ObjectDictionary(mobjSourceObject.SPFSession)
                Dim objEnum As SPF.Client.Schema.Collection.IObjectEnumerator = pobjItems.GetEnumerator
                Do While objEnum.MoveNext
                    If objEnum.Value.Interfaces.Contains("IRel") Then
                        Dim objRel As SPF.Client.Schema.Interface.IRel = CType(objEnum.Value.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel)
                        If strPathDef.Contains("1") Then
                            objItemCollection.Add(objRel.GetEnd1)
                        Else
                            objItemCollection.Add(objRel.GetEnd2)
                        End If
                    End If
                Loop
                objEnum = Nothing
                ' An empty set of ends stops the walk early with an empty result.
                If objItemCollection.Count = 0 Then
                    ' Nothing to expand further
                    Return objRet
                End If
            Else
                'This is the source for the columns. The source of this will be the common object for the path, when navigating back to the home acquisition object. 
                'This will be determined by the rel type path definations.
                mobjSourceObject = pobjItems(0)
                ' Records this step for SetValue. For example, "X_12" makes SetValue use "X" and
                ' also sets the End1 flag.
                mstrLastPathDefn = strPathDef
                If strPathDef.Contains("_12") Then
                    Me.mblnExpandEnd1s = True
                End If
                objItemCollection = pobjItems.ExpandRelationClientOnly(strPathDef)
            End If
            pintCnt = pintCnt + 1
            ' pintCnt is passed ByRef, so the recursive call advances the same counter.
            If (parrPathDefs.Length - 1) > pintCnt Then
                objRet.AddRange(OnPartExpandColumnItemForRels(objItemCollection, parrPathDefs, pintCnt))
            Else
                objRet.AddRange(objItemCollection)
            End If
            Return objRet

        End Function

        ''' <summary>
        ''' Builds the set of currently related objects, trying each source in the order described
        ''' for the file.
        ''' </summary>
        Private Function OnGetRelatedItems() As SPF.Client.Schema.Collection.IObjectDictionary
            Dim objRels As SPF.Client.Schema.Collection.IRelDictionary = Nothing
            Dim objColl As New SPF.Client.Schema.Collection.ObjectDictionary(mobjSourceObject.SPFSession)
            If mblnExpandEnd1s Then
                ' With the End1 flag set, the source's End1 relationships are read and their End2
                ' ends are collected; otherwise the reverse.
                objRels = Me.mobjSourceObject.GetEnd1Relationships().GetRels(Me.mobjRelDef.IObject.UID, SPF.Client.Schema.Collection.ExpandRelationSource.Client)
            Else
                objRels = Me.mobjSourceObject.GetEnd2Relationships().GetRels(Me.mobjRelDef.IObject.UID, SPF.Client.Schema.Collection.ExpandRelationSource.Client)
            End If
            If objRels.Count > 0 Then

                Dim objEnum As SPF.Client.Schema.Collection.IObjectEnumerator = objRels.GetEnumerator
                Do While objEnum.MoveNext
                    Dim objRel As SPF.Client.Schema.Interface.IRel = CType(objEnum.Value.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel)
                    Dim objEnd2 As SPF.Client.Schema.Interface.IObject = Nothing
                    If Me.mblnExpandEnd1s Then
                        objEnd2 = objRel.GetEnd2
                    Else
                        objEnd2 = objRel.GetEnd1
                    End If
                    objColl.Add(objEnd2)
                Loop
                objEnum = Nothing

            Else
                ' The path walk runs only with more than three steps. It always starts from the
                ' original source, so repeated calls walk the same path even after
                ' mobjSourceObject has moved.
                If marrPathDefs.Length > 3 Then
                    Dim coll As New SPF.Client.Schema.Collection.ObjectDictionary(mobjSourceObject.SPFSession)
                    coll.Add(mobjOrigSourceObject)
                    objColl.AddRange(OnPartExpandColumnItemForRels(coll, marrPathDefs, 0))
                Else
                    If mobjOrigItems.Count > 0 Then
                        objColl.AddRange(Me.mobjOrigItems)
                    End If

                End If
            End If

            ' When the value is replaced and nothing has been found, the relationships are read
            ' again with ExpandRelationSource.Auto instead of Client.
            If Me.mblnReplacedValue And objColl.Count = 0 Then
                If Me.mblnExpandEnd1s Then
                    objRels = Me.mobjSourceObject.GetEnd1Relationships().GetRels(Me.mobjRelDef.IObject.UID, SPF.Client.Schema.Collection.ExpandRelationSource.Auto)
                    If objRels.Count > 0 Then
                        objColl.AddRange(objRels.GetEnd2s)
                    End If
                Else
                    objRels = Me.mobjSourceObject.GetEnd2Relationships().GetRels(Me.mobjRelDef.IObject.UID, SPF.Client.Schema.Collection.ExpandRelationSource.Auto)
                    If objRels.Count > 0 Then
                        objColl.AddRange(objRels.GetEnd1s)
                    End If
                End If
            End If
            Return objColl
        End Function

        ''' <summary>
        ''' Loaded from the session on the first call and sorted by Name once. Later calls return
        ''' the same cached dictionary.
        ''' </summary>
        Public Overrides Function PickListCollection() As SPF.Client.Schema.Collection.IObjectDictionary
            If Me.mobjEntries Is Nothing Then
                Me.mobjEntries = Me.GetInterface().IObject.SPFSession.ItemsForTargetInterface(Me.TargetInterfaceDef)
                Me.mobjEntries.Sort("IObject", "Name")
            End If
            Return Me.mobjEntries
        End Function

        ''' <summary>
        ''' The getter always reports Enum; the setter still passes the value on to the base class.
        ''' </summary>
        Public Overrides Property ScopedBy() As ScopedByTypes
            Get
                Return ScopedByTypes.Enum
            End Get
            Set(ByVal value As ScopedByTypes)
                MyBase.ScopedBy = value
            End Set
        End Property

        ''' <summary>
        ''' Always reports the property as editable.
        ''' </summary>
        Public Overrides Property IsReadOnly() As Boolean
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
                MyBase.IsReadOnly = value
            End Set
        End Property

        ''' <summary>
        ''' Shadows the base SetValue and is driven by a check change in a list filled by Populate.
        ''' Indeterminate states are ignored, because neither branch below handles them.
        ''' </summary>
        Public Shadows Sub SetValue(ByVal pobjControl As CheckedListBox, ByVal pobjCheckEventArgs As ItemCheckEventArgs)
            If Me.mblnIsLoading Then
                Exit Sub
            End If
            Dim objContainer As SPF.Client.Schema.Collection.ContainerObjectDictionary = DirectCast(Me.GetInterface().IObject.Container, SPF.Client.Schema.Collection.ContainerObjectDictionary)
            ' Need to account for deselecting an item, means remove the relationship OR re-add a relationship that has been removed. 
            Dim objObjFlag As SPF.Client.Schema.Interface.IObject = CType(pobjControl.Items(pobjCheckEventArgs.Index), SPF.Client.Forms.SPFComboListObject).IObject
            Dim iObjRels As New SPF.Client.Schema.Collection.ObjectDictionary(objObjFlag.SPFSession)
            Dim objRels As SPF.Client.Schema.Collection.IRelDictionary = Nothing
            Dim strPathDef As String = ""
            ' Before any path walk, mstrLastPathDefn is Nothing, which compares equal to "" in
            ' Visual Basic, so the relationship definition UID is used instead.
            If Me.mstrLastPathDefn <> "" Then
                strPathDef = mstrLastPathDefn.Substring(0, mstrLastPathDefn.IndexOf("_"c))
            Else
                strPathDef = Me.mobjRelDef.IObject.UID
            End If
            ' Unchecking finds the first relationship whose far end has the unchecked object's
            ' OBID. A relationship with status Created is just dropped. Any other gets a
            ' "Terminated" delete instruction in the container and in the items under change,
            ' recorded in both lookup tables. If no relationship matches, nothing changes.
            If pobjCheckEventArgs.NewValue = CheckState.Unchecked Then
                If Me.mblnExpandEnd1s Then
                    objRels = Me.mobjSourceObject.GetEnd1Relationships().GetRels(strPathDef, SPF.Client.Schema.Collection.ExpandRelationSource.Client)
                Else
                    objRels = Me.mobjSourceObject.GetEnd2Relationships().GetRels(strPathDef, SPF.Client.Schema.Collection.ExpandRelationSource.Client)
                End If
                Dim objEnum As SPF.Client.Schema.Collection.IObjectEnumerator = objRels.GetEnumerator()
                Do While objEnum.MoveNext()
                    Dim objRel As SPF.Client.Schema.Interface.IRel = CType(objEnum.Value.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel)
                    Dim objEnd As SPF.Client.Schema.Interface.IObject = Nothing
                    If Me.mblnExpandEnd1s Then
                        objEnd = objRel.GetEnd2
                    Else
                        objEnd = objRel.GetEnd1
                    End If
                    If objEnd.OBID = objObjFlag.OBID Then
                        If objRel.IObject.Status = ObjectStatus.Created Then
                            iObjRels.Add(objRel.IObject)
                        Else
                            Dim objDel As SPF.Client.Schema.Interface.IObject = objContainer.CreateDeleteInstruction(objRel.IObject.UID, "Terminated")
                            objContainer.Add(objDel)
                            objContainer.ItemsUnderChange.Add(objDel)
                            mobjDeletedRelsLookup.Add(objObjFlag.OBID, objDel.OBID)
                            iObjRels.Add(objRel.IObject)
                            mobjDeletedRelsKeyedByDeleteInstOBID.Add(objDel.OBID, objEnum.Value)
                        End If
                        Exit Do
                    End If
                Loop
                objEnum = Nothing
                ' Each chosen relationship is removed from the source's relationship list. Its far
                ' end is removed from the container if present, and then the relationship itself
                ' is removed.
                Dim objObjEnum As SPF.Client.Schema.Collection.IObjectEnumerator = iObjRels.GetEnumerator()
                Do While objObjEnum.MoveNext()
                    'Remove the rel and item from container
                    If mblnExpandEnd1s Then
                        mobjSourceObject.GetEnd1Relationships().Remove(DirectCast(objObjEnum.Value.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel))
                        If objContainer.ContainsByObid(DirectCast(objObjEnum.Value.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel).OBID2) Then
                            objContainer.Remove(DirectCast(objObjEnum.Value.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel).OBID2)
                        End If
                    Else
                        mobjSourceObject.GetEnd2Relationships().Remove(DirectCast(objObjEnum.Value.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel))
                        If objContainer.ContainsByObid(DirectCast(objObjEnum.Value.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel).OBID1) Then
                            objContainer.Remove(DirectCast(objObjEnum.Value.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel).OBID1)
                        End If
                    End If
                    objContainer.Remove(objObjEnum.Value)
                Loop
                objObjEnum = Nothing
            ElseIf pobjCheckEventArgs.NewValue = CheckState.Checked Then
                If mobjDeletedRelsLookup.ContainsKey(objObjFlag.OBID) Then
                    'We have to undelete that rel or we'd end up deleting a rel that we should keep
                    Dim sDelInstOBID As String = CStr(mobjDeletedRelsLookup(objObjFlag.OBID))
                    ' The relationship object is read from mobjDeletedRelsKeyedByDeleteInstOBID,
                    ' and both lookup entries are cleared after the restore.
                    objContainer.Remove(sDelInstOBID)
                    Dim iObjKept As SPF.Client.Schema.Interface.IObject = DirectCast(mobjDeletedRelsKeyedByDeleteInstOBID(sDelInstOBID), SPF.Client.Schema.Interface.IObject)
                    If mblnExpandEnd1s Then
                        mobjSourceObject.GetEnd1Relationships().Add(iObjKept)
                    Else
                        mobjSourceObject.GetEnd2Relationships().Add(iObjKept)
                    End If
                    mobjDeletedRelsLookup.Remove(objObjFlag.OBID)
                    mobjDeletedRelsKeyedByDeleteInstOBID.Remove(sDelInstOBID)
                Else
                    ' Add a rel if possible
                    Dim objRel As SPF.Client.Schema.Interface.IRel = objContainer.CreateRel(strPathDef, Me.mobjSourceObject, objObjFlag)
                    If objRel IsNot Nothing Then
                        ' The new relationship takes the ContainerID of the first original
                        ' relationship, when there are any and that ID is not empty.
                        If mobjRels IsNot Nothing AndAlso mobjRels.Count > 0 Then
                            If mobjRels(0).IObject.ContainerID.Length > 0 Then
                                objRel.IObject.ContainerID = mobjRels(0).IObject.ContainerID
                            End If
                        End If
                        ' The relationship and the checked object join the container, the
                        ' relationship is recorded under change, and it is added to the source's
                        ' relationship list on the current end.
                        objContainer.Add(objRel.IObject)
                        objContainer.Add(objObjFlag)
                        objContainer.ItemsUnderChange.Add(objRel.IObject)
                        If mblnExpandEnd1s Then
                            mobjSourceObject.GetEnd1Relationships.Add(objRel)
                        Else
                            mobjSourceObject.GetEnd2Relationships.Add(objRel)
                        End If
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Gets the relationship items and populates the checked list box
        ''' </summary>
        ''' <param name="pobjControl"></param>
        ''' <remarks></remarks>
        Public Sub Populate(ByVal pobjControl As CheckedListBox)
            Dim strName As String = ""
            Dim strDescription As String = ""
            Dim strDisplayAs As String = ""
            Dim objControlEntry As SPF.Client.Forms.SPFComboListObject
            Dim objCtnrItemsObjectDict As New SPF.Client.Schema.Collection.ObjectDictionary(mobjSourceObject.SPFSession)
            ' The loading flag stays on until the list is filled.
            mblnIsLoading = True
            ' Related items are sorted by name and added checked. Their OBIDs are recorded so the
            ' pick-list pass can skip them.
            Dim objRelatedObjsList As SPF.Client.Schema.Collection.IObjectDictionary = OnGetRelatedItems()
            objRelatedObjsList.Sort("IObject", "Name")
            Dim objRelatedEnum As SPF.Client.Schema.Collection.IObjectEnumerator = objRelatedObjsList.GetEnumerator()
            Do While objRelatedEnum.MoveNext()
                Dim objItem As SPF.Client.Schema.Interface.IObject = objRelatedEnum.Value
                objCtnrItemsObjectDict.Add(objItem)
                strName = objItem.Name
                strDescription = objItem.Description
                ' An item named "P1" with description "Pump" shows as "P1, Pump"; with no
                ' description it shows as "P1".
                If strDescription <> "" Then
                    strDisplayAs = strName & ", " & strDescription
                Else
                    strDisplayAs = strName
                End If
                objControlEntry = New SPF.Client.Forms.SPFComboListObject(strName, strDisplayAs, objItem)
                pobjControl.Items.Add(objControlEntry, True)
            Loop
            objRelatedEnum = Nothing
            ' Pick-list entries not already related are added unchecked after the related ones.
            ' The finished list therefore shows the checked items first, then the unchecked ones.
            Dim objPickListEnum As SPF.Client.Schema.Collection.IObjectEnumerator = PickListCollection().GetEnumerator()
            Do While objPickListEnum.MoveNext()
                If objCtnrItemsObjectDict.ContainsByObid(objPickListEnum.Value.OBID) = False Then
                    strName = objPickListEnum.Value.Name
                    strDescription = objPickListEnum.Value.Description
                    If strDescription <> "" Then
                        strDisplayAs = strName & ", " & strDescription
                    Else
                        strDisplayAs = strName
                    End If
                    objControlEntry = New SPF.Client.Forms.SPFComboListObject(strName, strDisplayAs, objPickListEnum.Value)
                    pobjControl.Items.Add(objControlEntry)
                End If
            Loop
            objPickListEnum = Nothing
            ' Items display the DisplayAs text built above.
            pobjControl.DisplayMember = "DisplayAs"
            mblnIsLoading = False
        End Sub

    End Class
End Namespace
