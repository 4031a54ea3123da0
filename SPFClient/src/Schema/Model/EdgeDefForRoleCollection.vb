' Holds EdgeDefForRole entries built for one configuration context, with lookup by edge definition
' UID and sorting. Sort stores its CascadeOnly choice in a Shared field and then sorts the inner
' list with the nested comparer, which reads that field. Because the field is Shared, one setting
' applies to every collection, and each Sort call overwrites it.
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Interface
Imports SPF.Client.Configuration

Namespace Schema.Model
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary>
    '''     This class implements a collection of <see cref="EdgeDefForRole" /> objects.
    ''' </summary>
    ''' <remarks>
    '''     It also provides a <see cref="SPFConfiguration" /> query context and a sort capability.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------------------
    Public Class EdgeDefForRoleCollection
        Inherits CollectionBase

#Region "Member Variables"
        Private mobjQueryContext As SPFConfiguration
        ''' <summary>
        ''' Shared so the nested comparer, which holds no reference to a collection, can read the
        ''' current sort mode.
        ''' </summary>
        Private Shared mobjCascadeOnly As Boolean
        Private mobjRelLookaheadTime As TimeSpan

#End Region 'Member Variables

#Region "Construction and Initialization Code"
        ''' <summary>
        ''' Friend, so only code in this assembly creates these collections; the context stays fixed
        ''' for the collection's lifetime.
        ''' </summary>
        Friend Sub New(ByVal pobjQueryContext As SPFConfiguration)
            mobjQueryContext = pobjQueryContext
        End Sub

#End Region

#Region "External Properties/Methods"
        Public Property RelLookaheadTime() As TimeSpan
            Get
                Return mobjRelLookaheadTime
            End Get
            Set(ByVal value As TimeSpan)
                mobjRelLookaheadTime = value
            End Set
        End Property

        Public ReadOnly Property QueryContext() As SPFConfiguration
            Get
                Return mobjQueryContext
            End Get
        End Property

        ''' <summary>
        ''' Linear search comparing uid with each entry's EdgeDef.IObject.UID; the first match wins,
        ''' and no match gives Nothing.
        ''' </summary>
        Default Public ReadOnly Property IndexBy(ByVal uid As String) As EdgeDefForRole
            Get
                Dim objEdgeDefRole As EdgeDefForRole
                Dim enmTemp As IEnumerator
                enmTemp = GetEnumerator()
                While enmTemp.MoveNext()
                    objEdgeDefRole = CType(enmTemp.Current, EdgeDefForRole)
                    If objEdgeDefRole.EdgeDef.IObject.UID = uid Then
                        Return objEdgeDefRole
                    End If
                End While
                enmTemp = Nothing
                Return Nothing
            End Get
        End Property

        Public Function Add(ByVal value As IEdgeDef, ByVal parent As IObject, ByVal pstrCascadeName As String, ByVal pintRelCount As Integer) As EdgeDefForRole
            Dim objEdge As EdgeDefForRole
            ' Uses the four-argument EdgeDefForRole constructor, so RelTime ends up empty.
            objEdge = New EdgeDefForRole(value, parent, pstrCascadeName, pintRelCount)
            Add(objEdge)
            Return objEdge
        End Function

        Public Function Add(ByVal value As EdgeDefForRole) As Integer
            ' List.Add goes through CollectionBase's validation hooks and returns the index of the
            ' new entry.
            Return List.Add(value)
        End Function

        ''' <summary>
        ''' Appends the entries of values in order, sharing the same instances rather than copying
        ''' them.
        ''' </summary>
        Public Sub AddRange(ByVal values As EdgeDefForRoleCollection)
            Dim objTemp As EdgeDefForRole
            Dim enmTemp As IEnumerator
            enmTemp = values.GetEnumerator()
            While enmTemp.MoveNext()
                objTemp = CType(enmTemp.Current, EdgeDefForRole)
                Add(objTemp)
            End While
            enmTemp = Nothing
        End Sub

        Public Sub Sort(Optional ByVal CascadeOnly As Boolean = False)
            mobjCascadeOnly = CascadeOnly
            ' Sorts InnerList, the underlying ArrayList, directly. The comparer reads
            ' mobjCascadeOnly, which is set on the line above, so these two lines must stay in
            ' this order.
            InnerList.Sort(New SPFEdgeDefForRoleComparer())
        End Sub

#End Region 'External Properties/Methods

#Region "Nested class to sort collection"
        Public Class SPFEdgeDefForRoleComparer
            Implements IComparer

            Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                If TypeOf x Is EdgeDefForRole And TypeOf y Is EdgeDefForRole Then
                    Return Compare(DirectCast(x, EdgeDefForRole), DirectCast(y, EdgeDefForRole))
                Else
                    Return 0
                End If
            End Function

            ''' <summary>
            ''' With CascadeOnly set, entries whose cascade names are different and non-empty sort
            ''' by cascade name, and an entry without a cascade name sorts after one that has a
            ''' name. For example, B against A puts A first, and an empty name against A puts A
            ''' first. All other cases fall back to GUIDisplayAs, including CascadeOnly off or equal
            ''' names.
            ''' </summary>
            Function Compare(ByVal x As EdgeDefForRole, ByVal y As EdgeDefForRole) As Integer
                If mobjCascadeOnly And x.CascadeName <> "" And y.CascadeName <> "" And x.CascadeName <> y.CascadeName Then
                    Return x.CascadeName.CompareTo(y.CascadeName)
                ElseIf mobjCascadeOnly And x.CascadeName = "" And y.CascadeName <> "" Then
                    Return 1
                ElseIf mobjCascadeOnly And x.CascadeName <> "" And y.CascadeName = "" Then
                    Return -1
                Else
                    Return x.EdgeDef.IObject.GUIDisplayAs.CompareTo(y.EdgeDef.IObject.GUIDisplayAs)
                End If
            End Function
        End Class
#End Region
    End Class
End Namespace
