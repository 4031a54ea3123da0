' Models a single-valued property whose value is the name of one item of a target interface, and
' keeps the relationship from the owning object to that item in step with the value.
' PickListCollection loads and caches the candidate items, and SetValue looks entries up by name
' in that cache, so PickListCollection must have run before a value is set. SetValue finds the
' relationship that currently holds the value (in the container first, then in the items under
' change), retires it, and creates a new one to the picked entry. Retiring means a "Terminated"
' delete instruction the first time, or a plain removal from the container later. The replacement
' flag, the current relationship UID, the relationship definition UID and an optional stored
' source object carry state from one SetValue call to the next.
Option Explicit On
Option Strict On

Namespace Schema.Model
    Public Class RelatedItemProperty
        Inherits SPF.Client.Schema.Model.Property

        ''' <summary>
        ''' Interface definition whose items make up the pick list.
        ''' </summary>
        Private mstrTargetInterfaceDef As String = ""
        ''' <summary>
        ''' Tells which end of the relationship the owning object sits on. It decides the argument
        ''' order given to CreateRel and which end is read back from an existing relationship.
        ''' </summary>
        Private mblnIsEnd1OfRelationship As Boolean = False
        ''' <summary>
        ''' UID of the relationship that currently holds the value. It is refreshed when that
        ''' relationship is found and again whenever SetValue creates a new one.
        ''' </summary>
        Private mstrCurrRelUID As String = ""
        ''' <summary>
        ''' Pick list cache, filled only by PickListCollection. SetValue reads it without filling
        ''' it.
        ''' </summary>
        Private mobjEntries As SPF.Client.Schema.Collection.IObjectDictionary = Nothing
        ''' <summary>
        ''' Starts False only with the first constructor and becomes True after any SetValue call
        ''' that gets past its early exits. While False, the current relationship is treated as
        ''' stored and gets a delete instruction. Once True, the relationship and its far end are
        ''' removed from the container instead.
        ''' </summary>
        Private mblnReplacedValue As Boolean = False
        ''' <summary>
        ''' Owning end to use when no relationship exists yet. While it is set, SetValue skips the
        ''' search for the current relationship and uses this object as the end.
        ''' </summary>
        Private mobjSourceObject As SPF.Client.Schema.Interface.IObject = Nothing
        ''' <summary>
        ''' Relationship definition used for new relationships. It may start empty and is then
        ''' filled from the relationship named by mstrCurrRelUID.
        ''' </summary>
        Private mstrRelDefUID As String = ""

        ''' <summary>
        ''' Builds the property for a value already held by a known relationship. The value goes
        ''' into the base class field, and mblnReplacedValue stays False.
        ''' </summary>
        Public Sub New(ByVal pstrPropertyDefinitionUID As String, _
                       ByVal pstrTargetInterfaceDef As String, _
                       ByVal pblnIsEnd1OfRelationship As Boolean, _
                       ByVal pstrCurrRelUID As String, _
                       ByVal pstrCurrentValue As String)
            MyBase.New(pstrPropertyDefinitionUID, ScopedByTypes.Enum)
            Me.mstrTargetInterfaceDef = pstrTargetInterfaceDef
            Me.mblnIsEnd1OfRelationship = pblnIsEnd1OfRelationship
            Me.mstrCurrRelUID = pstrCurrRelUID
            Me.mstrValue = pstrCurrentValue
        End Sub

        ''' <summary>
        ''' Builds the property with no current relationship. The source object becomes the owning
        ''' end, and mblnReplacedValue is set so that the first SetValue call issues no delete
        ''' instruction.
        ''' </summary>
        Public Sub New(ByVal pstrPropertyDefinitionUID As String, _
               ByVal pstrTargetInterfaceDef As String, _
               ByVal pblnIsEnd1OfRelationship As Boolean, _
               ByVal pobjSourceObject As SPF.Client.Schema.Interface.IObject, _
               ByVal pstrRelDefUID As String)

            MyBase.New(pstrPropertyDefinitionUID, ScopedByTypes.Enum)
            Me.mstrTargetInterfaceDef = pstrTargetInterfaceDef
            Me.mblnIsEnd1OfRelationship = pblnIsEnd1OfRelationship
            Me.mobjSourceObject = pobjSourceObject
            Me.mstrRelDefUID = pstrRelDefUID
            Me.mblnReplacedValue = True
        End Sub

        Public ReadOnly Property TargetInterfaceDef() As String
            Get
                Return Me.mstrTargetInterfaceDef
            End Get
        End Property

        Public ReadOnly Property CurrRelUID() As String
            Get
                Return Me.mstrCurrRelUID
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the session on the first call. Every later call returns the same cached
        ''' dictionary.
        ''' </summary>
        Public Overrides Function PickListCollection() As SPF.Client.Schema.Collection.IObjectDictionary
            If Me.mobjEntries Is Nothing Then
                Me.mobjEntries = Me.GetInterface().IObject.SPFSession.ItemsForTargetInterface(Me.TargetInterfaceDef)
            End If
            Return Me.mobjEntries
        End Function

        ''' <summary>
        ''' The getter reports Enum whatever was last set; the setter still passes the value on to
        ''' the base class.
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
        ''' Always reports the property as editable, regardless of what the setter stored in the
        ''' base class.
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
        ''' Replaces the relationship behind the value. The existing relationship is located,
        ''' retired, then replaced by one to the picked entry; if the name is not in the pick list,
        ''' the owning end is stored for later instead.
        ''' </summary>
        Public Overrides Sub SetValue(ByVal value As String)
            ' An empty string is ignored, so this method cannot clear the value.
            If value.Length = 0 Then
                Exit Sub
            End If
            ' A repeated value is skipped only before the first replacement. After that, setting
            ' the same value again rebuilds the relationship.
            If value = mstrValue And mblnReplacedValue = False Then
                Exit Sub
            End If
            ' When the owning object has no container, the value is stored through the base class
            ' and no relationship work is done.
            Dim objContainer As SPF.Client.Schema.Collection.ContainerObjectDictionary = DirectCast(Me.GetInterface().IObject.Container, SPF.Client.Schema.Collection.ContainerObjectDictionary)
            If objContainer Is Nothing Then
                MyBase.SetValue(value)
                Exit Sub
            End If
            ' Nothing when the name is not in the pick list, which sends the call to the deferred
            ' branch further down.
            Dim objValueFKEntry As SPF.Client.Schema.Interface.IObject = Me.mobjEntries.ItemByName(value)
            Dim objCurrentFKEntry As SPF.Client.Schema.Interface.IObject = Nothing
            If String.IsNullOrEmpty(Me.mstrValue) = False Then
                objCurrentFKEntry = Me.mobjEntries.ItemByName(Me.mstrValue)
            End If
            ' Get the relationship object between source and curr property value object
            Dim objCurrRel As SPF.Client.Schema.Interface.IRel = Nothing
            Dim objEnd As SPF.Client.Schema.Interface.IObject = Nothing
            ' With no stored source object, the owning end has to be read from the relationship
            ' that links the owner to the current entry.
            If Me.mobjSourceObject Is Nothing Then
                If objCurrentFKEntry IsNot Nothing Then
                    ' If the definition UID is not yet known, it is taken from the relationship
                    ' recorded in mstrCurrRelUID, when that relationship is in the container.
                    If String.IsNullOrEmpty(Me.mstrRelDefUID) Then
                        Dim objKnownRel As SPF.Client.Schema.Interface.IObject = objContainer.Item(Me.mstrCurrRelUID)
                        If objKnownRel IsNot Nothing Then
                            Me.mstrRelDefUID = CType(objKnownRel.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel).DefUID
                        End If
                    End If
                    ' The container is searched first; the pending items under change are searched
                    ' only if the container has no match.
                    objCurrRel = Me.GetMatchingRelFromContainer(objContainer, Me.GetInterface().IObject, objCurrentFKEntry.IObject, Me.mstrRelDefUID)
                    If objCurrRel Is Nothing Then
                        objCurrRel = Me.GetMatchingRelFromDictionary(objContainer.ItemsUnderChange, Me.GetInterface().IObject, objCurrentFKEntry.IObject, Me.mstrRelDefUID)
                    End If
                    If objCurrRel IsNot Nothing Then
                        Me.mstrCurrRelUID = objCurrRel.IObject.UID
                    End If
                End If
                ' The owning end is End1 when the owner is End1, otherwise End2. If no
                ' relationship was found and no source object is stored, objEnd stays Nothing.
                If objCurrRel IsNot Nothing Then
                    objEnd = objCurrRel.GetEnd1()
                    If Me.mblnIsEnd1OfRelationship = False Then
                        objEnd = objCurrRel.GetEnd2()
                    End If
                    Me.mstrRelDefUID = objCurrRel.DefUID
                End If
            Else
                objEnd = Me.mobjSourceObject
            End If
            ' Before the first replacement, the current relationship is queued for deletion with
            ' status "Terminated". After it, the relationship was created by an earlier call, so
            ' it and its far end (the previously picked entry) are simply removed from the
            ' container.
            If Me.mblnReplacedValue = False Then
                Dim objDeleteInstruction As SPF.Client.Schema.Interface.IObject = objContainer.CreateDeleteInstruction(Me.mstrCurrRelUID, "Terminated")
                If objDeleteInstruction IsNot Nothing AndAlso objContainer.ItemsUnderChange IsNot Nothing Then
                    objContainer.ItemsUnderChange.Add(objDeleteInstruction)
                End If
            Else
                Dim currRelObject As SPF.Client.Schema.Interface.IObject = objContainer.Item(Me.mstrCurrRelUID)
                If currRelObject IsNot Nothing Then
                    Dim objEndEntries As SPF.Client.Schema.Interface.IObject = CType(currRelObject.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel).GetEnd1()
                    ' The far end is the one opposite the owner, so an owner at End1 removes End2
                    ' and an owner at End2 removes End1.
                    If Me.mblnIsEnd1OfRelationship Then
                        objEndEntries = CType(currRelObject.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel).GetEnd2()
                    End If
                    objContainer.Remove(objEndEntries)
                    objContainer.Remove(currRelObject)
                End If
            End If
            If objValueFKEntry IsNot Nothing Then
                ' The owning end is passed on its own side of the relationship and the picked entry
                ' on the other.
                Dim objNewRel As SPF.Client.Schema.Interface.IRel = Nothing
                ' The argument order follows mblnIsEnd1OfRelationship, so the owner always lands
                ' on its own end.
                If Me.mblnIsEnd1OfRelationship Then
                    objNewRel = objContainer.CreateRel(Me.mstrRelDefUID, objEnd, objValueFKEntry)
                Else
                    objNewRel = objContainer.CreateRel(Me.mstrRelDefUID, objValueFKEntry, objEnd)
                End If
                If objNewRel IsNot Nothing Then
                    If objCurrRel IsNot Nothing Then
                        ' The new relationship inherits the old one's ContainerID, but only when
                        ' that ID is not empty.
                        If objCurrRel.IObject.ContainerID.Length > 0 Then
                            objNewRel.IObject.ContainerID = objCurrRel.IObject.ContainerID
                        End If
                    End If
                    If objNewRel IsNot Nothing AndAlso objContainer.ItemsUnderChange IsNot Nothing Then
                        objContainer.ItemsUnderChange.Add(objNewRel.IObject)
                    End If
                End If
                ' The picked entry joins the container. This mirrors the removal of the old far
                ' end on the next replacement.
                objContainer.Add(objValueFKEntry)
                If objNewRel IsNot Nothing Then
                    ' Storing the new UID lets the next call find and remove this relationship
                    ' through the container lookup above.
                    Me.mstrCurrRelUID = objNewRel.IObject.UID
                End If
                Me.mblnReplacedValue = True
                Me.mstrValue = value
                ' Clearing the stored source forces the next call to locate the owning end through
                ' the relationship it just created.
                Me.mobjSourceObject = Nothing
            Else
                ' Don't Create the relationship now, instead store the source object in the definition object
                ' Use the Value and display value sets to specify the FK, extra work to manage the relationship during 
                ' MSSO acquire
                Me.mobjSourceObject = objEnd
                ' No relationship is created here. The stored end is used directly as the owning
                ' end on the next call.
                Me.mblnReplacedValue = True
                Me.mstrValue = value
            End If
            ' The old relationship object leaves the container in every case where one was found.
            If objCurrRel IsNot Nothing Then
                objContainer.Remove(objCurrRel.IObject)
            End If
        End Sub

        ''' <summary>
        ''' Scans the pending items for an object of class "Rel" with the given definition whose
        ''' ends match the two objects in either order, and returns the first match or Nothing. For
        ''' example, a relationship with UID1 = B and UID2 = A matches ends A and B through the
        ''' second clause.
        ''' </summary>
        Private Function GetMatchingRelFromDictionary(ByRef pobjContainer As SPF.Client.Schema.Collection.IObjectDictionary, ByRef pobjEnd1 As SPF.Client.Schema.Interface.IObject, ByRef pobjEnd2 As SPF.Client.Schema.Interface.IObject, ByVal pstrRelDefUID As String) As SPF.Client.Schema.Interface.IRel

            Dim objEnumerator As SPF.Client.Schema.Collection.IObjectEnumerator = pobjContainer.GetEnumerator()
            Do While objEnumerator.MoveNext
                If objEnumerator.Value.ClassDefinitionUID = "Rel" Then

                    Dim objRel As SPF.Client.Schema.Interface.IRel = DirectCast(objEnumerator.Value.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel)
                    If objRel.DefUID = pstrRelDefUID Then
                        If (objRel.UID1 = pobjEnd1.UID And objRel.UID2 = pobjEnd2.UID) _
                            Or (objRel.UID2 = pobjEnd1.UID And objRel.UID1 = pobjEnd2.UID) Then
                            Return objRel
                        End If
                    End If
                End If
            Loop
            objEnumerator = Nothing
            Return Nothing

        End Function

        ''' <summary>
        ''' Same either-order matching as GetMatchingRelFromDictionary, applied to the container
        ''' itself.
        ''' </summary>
        Private Function GetMatchingRelFromContainer(ByRef pobjContainer As SPF.Client.Schema.Collection.ContainerObjectDictionary, ByRef pobjEnd1 As SPF.Client.Schema.Interface.IObject, ByRef pobjEnd2 As SPF.Client.Schema.Interface.IObject, ByVal pstrRelDefUID As String) As SPF.Client.Schema.Interface.IRel

            Dim objEnumerator As SPF.Client.Schema.Collection.IObjectEnumerator = pobjContainer.GetEnumerator()
            Do While objEnumerator.MoveNext
                If objEnumerator.Value.ClassDefinitionUID = "Rel" Then
                    Dim objRel As SPF.Client.Schema.Interface.IRel = DirectCast(objEnumerator.Value.Interfaces("IRel"), SPF.Client.Schema.Interface.IRel)
                    If objRel.DefUID = pstrRelDefUID Then
                        If (objRel.UID1 = pobjEnd1.UID And objRel.UID2 = pobjEnd2.UID) _
                            Or (objRel.UID2 = pobjEnd1.UID And objRel.UID1 = pobjEnd2.UID) Then
                            Return objRel
                        End If
                    End If
                End If
            Loop
            objEnumerator = Nothing
            Return Nothing

        End Function

    End Class
End Namespace
