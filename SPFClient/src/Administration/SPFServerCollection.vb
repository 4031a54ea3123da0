' Keeps an ordered list of SPFServer objects tied to one SPFConnection, tracks a selected
' position, and raises Changed and SelectedIndexChanged. Adds and removals go through
' CollectionBase's List, whose hooks set each server's back-reference, shift the selected index
' and raise Changed. Indexer writes go straight to InnerList and do that work themselves. Name
' lookups scan in order and return the first match or -1, and most name-based members rely on that
' result.
Option Strict On
Option Explicit On

Namespace Administration
Public Class SPFServerCollection
	Inherits CollectionBase

#Region " Declarations "

    Protected mobjSPFConnection As SPFConnection = Nothing
    ''' <summary>
    ''' -1 means nothing is selected; it is also the value restored after Clear or after the last
    ''' item is removed.
    ''' </summary>
    Protected mintSelectedIndex As Integer = -1

#End Region
#Region " Events "

	Public Event Changed(ByVal sender As SPFServerCollection)
	Public Event SelectedIndexChanged(ByVal sender As SPFServerCollection)

#End Region
#Region " Constructors "

    Protected Friend Sub New(ByRef pobjSPFConnection As SPFConnection)
        mobjSPFConnection = pobjSPFConnection
    End Sub

#End Region
#Region " Properties "

    Public ReadOnly Property SPFConnection() As SPFConnection
        Get
            Return mobjSPFConnection
        End Get
    End Property

    Default Public Property Item(ByVal index As Integer) As SPFServer
        Get
            Return CType(InnerList.Item(index), SPFServer)
        End Get
        Set(ByVal Value As SPFServer)
            ' Writes through InnerList, so the insert and remove hooks never run: the
            ' back-reference is set and Changed is raised here instead.
            If Value IsNot Nothing Then Value.SPFServerCollection = Me
            InnerList.Item(index) = Value
            OnChange()
        End Set
    End Property

    ''' <summary>
    ''' An unknown name makes IndexOf return -1, so both get and set fail inside InnerList instead
    ''' of yielding Nothing.
    ''' </summary>
    Default Public Property Item(ByVal pstrName As String) As SPFServer
        Get
            Return Item(IndexOf(pstrName))
        End Get
        Set(ByVal Value As SPFServer)
            Item(IndexOf(pstrName)) = Value
        End Set
    End Property

    Public Property SelectedServer() As SPFServer
        Get
            If SelectedIndex > -1 Then
                Return Item(SelectedIndex)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As SPFServer)
            ' Matching is by name, so a different object with a listed name selects the listed
            ' server, and an unknown name gives -1, which clears the selection.
            SelectedIndex = IndexOf(Value)
        End Set
    End Property

    Public Property SelectedIndex() As Integer
        Get
            Return mintSelectedIndex
        End Get
        Set(ByVal Value As Integer)
            ' Only the upper bound is checked, and the event fires even when the value is
            ' unchanged.
            If Value < Count Then
                mintSelectedIndex = Value
                OnSelectedIndexChanged()
            End If
        End Set
    End Property

#End Region
#Region " Protected Methods "

    Protected Friend Overloads Sub OnChange()
        RaiseEvent Changed(Me)
    End Sub

    Protected Friend Overloads Sub OnSelectedIndexChanged()
        RaiseEvent SelectedIndexChanged(Me)
    End Sub

#End Region
#Region " Public Methods "

    Public Function toArray() As SPFServer()
        Return CType(InnerList.ToArray(GetType(SPFServer)), SPFServer())
    End Function

    Public Overloads Function Add(ByRef pobjSPFServer As SPFServer) As Integer
        Return List.Add(pobjSPFServer)
    End Function
    Public Overloads Function Add(ByVal pstrName As String, pstrWebHost As String, pstrWebDirectory As String) As Integer
        Return Me.Add(New SPFServer(pstrName, pstrWebHost, pstrWebDirectory))
    End Function
    Public Overloads Function Add(ByVal pstrName As String, ByVal pstrWebHost As String, ByVal pstrWebDirectory As String, ByVal pblnEditable As Boolean, ByVal pblnIsSecure As Boolean, ByVal pblnTrusted As Boolean) As Integer
        Return Me.Add(New SPFServer(pstrName, pstrWebHost, pstrWebDirectory, pblnEditable, pblnIsSecure, pblnTrusted))
    End Function

    Protected Overrides Sub onInsert(ByVal Index As Integer, ByVal Value As Object)        
        ' Accepts SPFServer or any subclass; other objects are still inserted but get no
        ' back-reference.
        If Value.GetType() Is GetType(SPFServer) Or Value.GetType().IsSubclassOf(GetType(SPFServer)) Then
            CType(Value, SPFServer).SPFServerCollection = Me
        End If
    End Sub

    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
        ' Count already includes the new item here, so the setter's bound check passes: with three
        ' items and index 2 selected, inserting at 1 makes Count 4 and moves the selection to 3,
        ' keeping the same server selected.
        If index <= mintSelectedIndex Then
            Me.SelectedIndex += 1
        End If
        OnChange()
        MyBase.OnInsertComplete(index, value)
    End Sub

    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        ' Count is already reduced here. Selected 3, remove at 1 gives 2; removing the selected
        ' item falls back to the first remaining one, or -1 when the list is empty.
        If index < mintSelectedIndex Then
            Me.SelectedIndex -= 1
        ElseIf index = mintSelectedIndex Then
            If Me.Count > 0 Then
                Me.SelectedIndex = 0
            Else
                Me.SelectedIndex = -1
            End If
        End If
        OnChange()
        MyBase.OnRemoveComplete(index, value)
    End Sub

    Protected Overrides Sub OnClearComplete()
        Me.SelectedIndex = -1
        OnChange()
        MyBase.OnClearComplete()
    End Sub

    Public Function IndexOf(ByVal pstrName As String) As Integer
        For Each objSPFServer As SPFServer In InnerList
            ' With duplicate names the earliest entry always wins.
            If objSPFServer.Name = pstrName Then Return InnerList.IndexOf(objSPFServer)
        Next
        Return -1
    End Function

    Public Function IndexOf(ByVal pobjSPFServer As SPFServer) As Integer
        Return IndexOf(pobjSPFServer.Name)
    End Function

    Public Sub Remove(ByVal pobjSPFServer As SPFServer)
        ' Removes the first server with this name, which may not be the object passed; an unknown
        ' name makes RemoveAt(-1) throw.
        Me.RemoveAt(IndexOf(pobjSPFServer.Name))
    End Sub

#End Region

End Class
End Namespace
