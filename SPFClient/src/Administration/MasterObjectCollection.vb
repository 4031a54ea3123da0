' Keeps an identity map from each object's unique key to a weak reference, so the same IObject
' instance can be found again without being kept alive by the map. Lookups through Item drop
' entries whose objects have been collected. Methods that walk the dictionary set mblnEnumerating
' first. Any Add or Remove made during the walk is then queued rather than changing the dictionary
' mid-enumeration, and OnProcessQueues applies the queued changes once the walk ends. Insertions
' and removals lock the dictionary itself.
Namespace Administration
Public Class MasterObjectCollection

#Region "Member Variables"
    Private mobjSPFSession As SPFSession
    ''' <summary>
    ''' Weak values let cached objects be garbage collected, so a key can outlive its object until a
    ''' lookup finds the reference dead.
    ''' </summary>
    Private mobjMasterCollection As Dictionary(Of String, WeakReference)
    ''' <summary>
    ''' While True, Add and Remove only queue their work; each walk resets it to False and then
    ''' drains the queues.
    ''' </summary>
    Private mblnEnumerating As Boolean = False
    Private mobjAddQueue As Queue(Of Schema.[Interface].IObject)
    Private mobjRemoveQueue As Queue(Of String)
#End Region

#Region "Constuctor/Destructor"
    Protected Friend Sub New(ByRef pobjSPFSession As SPFSession)
        mobjSPFSession = pobjSPFSession
        mobjMasterCollection = New Dictionary(Of String, WeakReference)
        mobjAddQueue = New Queue(Of Schema.[Interface].IObject)
        mobjRemoveQueue = New Queue(Of String)
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property SPFSession() As SPFSession
        Get
            Return mobjSPFSession
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing both for unknown keys and for keys whose object was collected; in the second
    ''' case the stale key is removed, or queued for removal during a walk.
    ''' </summary>
    Default ReadOnly Property Item(ByVal pstrOBID As String) As Schema.[Interface].IObject
        Get
            If mobjMasterCollection.ContainsKey(pstrOBID) Then
                Dim objWeakRef As WeakReference = mobjMasterCollection(pstrOBID)

                'Need to check if the object is alive - we can use it. If it's dead, remove it
                'from the master collection
                If objWeakRef.IsAlive Then
                    Return CType(objWeakRef.Target, Schema.[Interface].IObject)
                Else
                    Remove(pstrOBID)
                End If

            End If

            Return Nothing
        End Get
    End Property
#End Region

#Region "Interface - internal to outside world"

    Public Sub Add(ByVal value As Schema.[Interface].IObject)

        If mblnEnumerating Then
            mobjAddQueue.Enqueue(value)
        Else
            AddItem(value, value.UniqueKey)
        End If

    End Sub

    ''' <summary>
    ''' Checks keys only, so it returns True for an entry whose object has already been collected;
    ''' use Item to test whether the object is still alive.
    ''' </summary>
    Public Function Contains(ByVal pstrOBID As String) As Boolean
        Return mobjMasterCollection.ContainsKey(pstrOBID)
    End Function

    Public Sub Remove(ByVal pstrOBID As String)

        If mblnEnumerating Then
            mobjRemoveQueue.Enqueue(pstrOBID)
        Else
            SyncLock mobjMasterCollection
                mobjMasterCollection.Remove(pstrOBID)
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' Linear scan in dictionary order that skips collected targets and returns the first object
    ''' whose UID matches, or Nothing.
    ''' </summary>
    Public Function GetByUID(ByVal pstrUID As String) As Schema.[Interface].IObject
        Dim objFind As Schema.[Interface].IObject = Nothing

        mblnEnumerating = True

        For Each objKvp As KeyValuePair(Of String, WeakReference) In mobjMasterCollection

            Dim objIObject = CType(objKvp.Value.Target, Schema.[Interface].IObject)

            If objIObject IsNot Nothing Then
                If objIObject.UID = pstrUID Then
                    objFind = objIObject
                    Exit For
                End If
            End If

        Next

        mblnEnumerating = False
        OnProcessQueues()

        Return objFind

    End Function

#End Region

#Region "Internal"


    Private Sub AddItem(ByVal value As Schema.[Interface].IObject, ByVal pstrKey As String)

        'If the object is already present, perform a replace
        Dim objObject = Me(pstrKey)

        If objObject IsNot Nothing Then
            'Essentially we need to ensure that the current IObject reference points 
            'to the supplied object
            value = objObject
        Else
            'Attempt to add to the collection
            SyncLock mobjMasterCollection
                ' Keyed by value.UniqueKey, which Add also passes as pstrKey.
                mobjMasterCollection.Add(value.UniqueKey, New WeakReference(value))
            End SyncLock
            'Set the flag on the newly added object to indicate that it's now in the MOC
            value.IsInMasterCollection = True
        End If
    End Sub

    ''' <summary>
    ''' Runs with mblnEnumerating already False, so the Add and Remove calls here act directly
    ''' instead of queueing again; all queued adds are applied before any queued removes.
    ''' </summary>
    Private Sub OnProcessQueues()

        While mobjAddQueue.Count > 0
            Add(mobjAddQueue.Dequeue)
        End While

        mobjAddQueue = New Queue(Of Schema.[Interface].IObject)

        While mobjRemoveQueue.Count > 0
            Remove(mobjRemoveQueue.Dequeue)
        End While

        mobjRemoveQueue = New Queue(Of String)

    End Sub


    Public Sub MarkAllDisplayedObjectAsOfDate()

        mblnEnumerating = True

        For Each objKvp As KeyValuePair(Of String, WeakReference) In mobjMasterCollection

            Dim objIObject = CType(objKvp.Value.Target, Schema.[Interface].IObject)

            If objIObject IsNot Nothing Then
                ' Objects exposing the IRel interface are skipped.
                If Not objIObject.Interfaces.Contains("IRel") Then
                    objIObject.HasCachedRHMThenSetOutOfDate()
                End If
            End If

        Next

        mblnEnumerating = False
        OnProcessQueues()

    End Sub

    Public Sub MarkConfigItemsOutOfDate()

        mblnEnumerating = True

        For Each objKvp As KeyValuePair(Of String, WeakReference) In mobjMasterCollection

            Dim objIObject = CType(objKvp.Value.Target, Schema.[Interface].IObject)

            If objIObject IsNot Nothing Then
                If Not objIObject.Interfaces.Contains("IRel") Then
                    objIObject.IsOutOfDate = True
                    ' Runs during the walk, so this only queues the object; afterwards AddItem
                    ' finds the existing live entry and adds nothing.
                    Me.Add(objIObject)
                End If
            End If

        Next

        mblnEnumerating = False
        OnProcessQueues()

    End Sub

#End Region

End Class
End Namespace
