' Keeps the sessions of one connection in insertion order and tracks which one is selected by
' index. Add selects each newly added session, and Remove shifts the selection so it keeps
' pointing at the same session or a neighbour. Every selection change raises SelectedIndexChanged
' and then tells the owning connection through OnSessionChange.
Option Strict On
Option Explicit On
Imports System
Imports System.Collections

Namespace Administration
    Public Class SPFSessionCollection
        Inherits CollectionBase
        Private mobjSPFConnection As SPFConnection
        ''' <summary>
        ''' Starts at 0 even while the collection is empty, so SelectedItem returns Nothing until a
        ''' session exists; after the last session is removed it becomes -1.
        ''' </summary>
        Private mintSelectedIndex As Integer = 0

        Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

        Friend Sub New(ByRef pobjSPFConnection As SPFConnection)
            mobjSPFConnection = pobjSPFConnection
        End Sub

        Public ReadOnly Property SPFConnection() As SPFConnection
            Get
                Return mobjSPFConnection
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As SPFSession
            Get
                Return CType(MyBase.InnerList.Item(index), SPFSession)
            End Get
        End Property

        Public Property SelectedIndex() As Integer
            Get
                Return mintSelectedIndex
            End Get
            Set(ByVal value As Integer)
                ' An index outside 0 to Count-1 throws from the list indexer, and setting the
                ' index that is already selected raises nothing.
                If Me.Item(value) Is Nothing = False And mintSelectedIndex <> value Then
                    mintSelectedIndex = value
                    OnSelectedIndexChange(EventArgs.Empty)
                End If
            End Set
        End Property
        Public Property SelectedItem() As SPFSession
            Get
                If mintSelectedIndex >= 0 AndAlso mintSelectedIndex < MyBase.InnerList.Count Then
                    Return CType(MyBase.InnerList.Item(mintSelectedIndex), SPFSession)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal value As SPFSession)
                Dim intIndex As Integer
                intIndex = Me.IndexOf(value)
                If intIndex <> -1 Then
                    Me.SelectedIndex = intIndex
                End If
            End Set
        End Property
        Friend Function Add(ByRef pobjSession As SPFSession) As Integer
            ' Adding to an empty collection yields index 0, which equals the initial selection, so
            ' no change event fires for that first session.
            Me.SelectedIndex = MyBase.InnerList.Add(pobjSession)
            Return Me.SelectedIndex
        End Function

        Public Sub Remove(ByVal pobjSession As SPFSession)
            Dim intIndex As Integer = MyBase.InnerList.IndexOf(pobjSession)
            MyBase.InnerList.Remove(pobjSession)
            If intIndex <> -1 Then
                ' Example: with three sessions and index 2 selected, removing index 0 moves the
                ' selection to 1 without an event; removing index 2 itself leaves two items, so
                ' the selection clamps to 1 and the event fires.
                If intIndex < mintSelectedIndex Then
                    mintSelectedIndex -= 1
                ElseIf intIndex = mintSelectedIndex Then
                    If mintSelectedIndex >= MyBase.InnerList.Count Then
                        mintSelectedIndex = MyBase.InnerList.Count - 1
                    End If
                    OnSelectedIndexChange(EventArgs.Empty)
                End If
            End If
        End Sub
        Public Function IndexOf(ByVal pobjSession As SPFSession) As Integer
            Return MyBase.InnerList.IndexOf(pobjSession)
        End Function
        Protected Overridable Sub OnSelectedIndexChange(ByVal e As EventArgs)
            RaiseEvent SelectedIndexChanged(Me, e)
            Me.SPFConnection.OnSessionChange(e)
        End Sub
    End Class
End Namespace
