' Extends the Windows Forms list column header with the schema identifiers a column shows:
' property definition, edge definition, graph edge name and column item UID. It also holds an
' order value, a dynamic-item flag and a visibility flag of its own. Every parameterised
' constructor funnels into initialise, and the shorter ones fill the missing arguments with empty
' strings and False. The constructor taking a column item and a column set column item derives
' text, width, order and visibility from those schema objects. CloneColumnHeader rebuilds a header
' with the same values through the full constructor.
Namespace Forms
Public Class ColumnHeader
Inherits System.Windows.Forms.ColumnHeader


    Private mblnRaiseEvents As Boolean = True
    ''' <summary>
    ''' Backing field for the Visible property declared here. It is only stored, and nothing in this
    ''' class applies it to a list view.
    ''' </summary>
    Private mblnVisible As Boolean
    Private mstrEdgeDefUID As String
    Private mstrPropertyDefUID As String
    Private mintOrderValue As Integer
    Private mstrGraphEdgeName As String
    Private mblnDynamicItem As Boolean = False
    ''' <summary>
    ''' Starts as an empty string, unlike the other identifier fields, which stay Nothing after the
    ''' parameterless constructor.
    ''' </summary>
    Private mstrColumnItemUID As String = String.Empty

    ''' <summary>
    ''' Does not call initialise, so Visible stays False, the order value is 0 and the width keeps
    ''' the base class default.
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal pblnVisible As Boolean, _
            ByVal pstrText As String, _
            ByVal pstrPropertyDefUID As String, _
            ByVal pintWidth As Integer, _
            ByVal pintOrderValue As Integer)
        ' Delegates with an empty edge definition UID. That overload then supplies an empty graph
        ' edge name, a False dynamic flag and an empty column item UID.
        Me.New(pblnVisible, _
               pstrText, _
               pstrPropertyDefUID, _
               "", _
               pintWidth, _
               pintOrderValue)
        
    End Sub

    Sub New(ByVal pblnVisible As Boolean, _
            ByVal pstrText As String, _
            ByVal pstrPropertyDefUID As String, _
            ByVal pstrEdgeDefUID As String, _
            ByVal pintWidth As Integer, _
            ByVal pintOrderValue As Integer)
        MyBase.New()
        Call Me.initialise(pblnVisible, _
                           pstrText, _
                           pstrPropertyDefUID, _
                           pstrEdgeDefUID, _
                           pintWidth, _
                           pintOrderValue, _
                           "", _
                           False, _
                           "")

    End Sub

    Sub New(ByVal pblnVisible As Boolean, _
        ByVal pstrText As String, _
        ByVal pstrPropertyDefUID As String, _
        ByVal pstrEdgeDefUID As String, _
        ByVal pintWidth As Integer, _
        ByVal pintOrderValue As Integer, _
        ByVal pstrGraphEdgeName As String, _
        ByVal pblnDynamicItem As Boolean, _
        ByVal pstrColunmItemUID As String)

        MyBase.New()
        Call Me.initialise(pblnVisible, _
                           pstrText, _
                           pstrPropertyDefUID, _
                           pstrEdgeDefUID, _
                           pintWidth, _
                           pintOrderValue, _
                           pstrGraphEdgeName, _
                           pblnDynamicItem, _
                           pstrColunmItemUID)

    End Sub

    Public Sub New(ByVal pobjColumnItem As SPF.Client.Schema.Interface.ISPFColumnItem, _
                   ByVal pobjColumnSetColumnItem As SPF.Client.Schema.Interface.ISPFColumnSetColumnItem)
        MyBase.New()

        Dim blnVisible As Boolean = True
        ' A column whose relation order value is 0 is created hidden. Any other value, including a
        ' negative one, leaves it visible.
        If CInt(pobjColumnSetColumnItem.IRel.OrderValue) = 0 Then
            blnVisible = False
        End If

        ' The width is the column size times 7. For example, size 20 gives 140, and size 0 gives
        ' 0, which initialise replaces with 12. The column item UID comes from the column item's
        ' own object UID.
        Call Me.initialise(blnVisible, _
                           pobjColumnSetColumnItem.SPFColumnDisplayAs, _
                           pobjColumnItem.SPFCIPropertyDefUID, _
                           pobjColumnItem.SPFCIEdgeDefUID, _
                           pobjColumnSetColumnItem.SPFColumnSize * 7, _
                           pobjColumnSetColumnItem.IRel.OrderValue, _
                           pobjColumnItem.SPFCIGraphEdgeName, _
                           pobjColumnItem.SPFCIDynamicItem, _
                           pobjColumnItem.IObject.UID)
    End Sub

    Private Sub initialise(ByVal pblnVisible As Boolean, _
                           ByVal pstrText As String, _
                           ByVal pstrPropertyDefUID As String, _
                           ByVal pstrEdgeDefUID As String, _
                           ByVal pintWidth As Integer, _
                           ByVal pintOrderValue As Integer, _
                           ByVal pstrGraphEdgeName As String, _
                           ByVal pblnDynamicItem As Boolean, _
                           ByVal pstrColunmItemUID As String)

        Me.Visible = pblnVisible
        Me.Text = pstrText
        ' Only an exact 0 is replaced with 12, so a negative width reaches the base Width
        ' unchanged.
        If pintWidth = 0 Then
            pintWidth = 12
        End If
        Me.Width = pintWidth
        Me.mstrPropertyDefUID = pstrPropertyDefUID
        Me.mstrEdgeDefUID = pstrEdgeDefUID
        Me.mintOrderValue = pintOrderValue
        Me.mstrGraphEdgeName = pstrGraphEdgeName
        Me.mblnDynamicItem = pblnDynamicItem
        Me.mstrColumnItemUID = pstrColunmItemUID

    End Sub

#Region " Properties "

    ''' <summary>
    ''' Reads and writes only the stored flag. Changing it does not add or remove the column in any
    ''' list view.
    ''' </summary>
    Public Shadows Property Visible() As Boolean
        Get
            Return Me.mblnVisible
        End Get
        Set(ByVal Value As Boolean)
            Me.mblnVisible = Value
        End Set
    End Property


    Public ReadOnly Property EdgeDefUID() As String
        Get
            Return mstrEdgeDefUID
        End Get
    End Property

    Public ReadOnly Property PropertyDefUID() As String
        Get
            Return mstrPropertyDefUID
        End Get
    End Property

    Public ReadOnly Property OrderValue() As Integer
        Get
            Return Me.mintOrderValue
        End Get
    End Property

    Public ReadOnly Property GraphEdgeName() As String
        Get
            Return Me.mstrGraphEdgeName
        End Get
    End Property

    Public ReadOnly Property DynamicItem() As Boolean
        Get
            Return Me.mblnDynamicItem
        End Get
    End Property


    Public ReadOnly Property ColumnItemUID() As String
        Get
            Return Me.mstrColumnItemUID
        End Get
    End Property

#End Region

#Region " Public Methods "

    Public Function CloneColumnHeader() As ColumnHeader
        Dim objColumn As ColumnHeader
        ' The copy takes the current Width and Visible, not the values first passed in, and is a
        ' new header that is not attached to any list view.
        objColumn = New ColumnHeader(Me.Visible, _
                                     Me.Text, _
                                     Me.PropertyDefUID, _
                                     Me.EdgeDefUID, _
                                     Me.Width, _
                                     Me.OrderValue, _
                                     Me.GraphEdgeName, _
                                     Me.DynamicItem, _
                                     Me.ColumnItemUID)
        Return objColumn
    End Function
    ''' <summary>
    ''' Returns the header text, so a list or combo box that shows the object displays the column
    ''' caption.
    ''' </summary>
    Public Overrides Function toString() As String
        Return Me.Text
    End Function

#End Region

End Class
End Namespace
