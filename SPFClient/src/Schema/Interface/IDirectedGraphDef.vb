' Wraps a directed graph definition whose GraphDefn property is a comma-separated token string.
' The first token names the starting interface, which is the text before its first slash. Every
' later token is a slash-separated triple of relationship definition, edge definition and starting
' edge definition. GetStartingInterface reads only the first token, and GetGraphDefDetails turns
' the remaining tokens into IDirectedGraphDefDetail objects. Both methods re-read the property on
' each call, so nothing is cached between calls.
Namespace Schema.Interface


    ''' <summary>
    ''' Handles a DirectedGraphDef of ComplexGraphDef .
    ''' </summary>
    Public Class IDirectedGraphDef : Inherits SPF.Client.Schema.Model.InterfaceBase

        Public Sub New(ByVal pobjParent As SPF.Client.Schema.Model.ClassBase)
            MyBase.New("IDirectedGraphDef", pobjParent)
        End Sub

#Region "Properties"

        ''' <summary>
        ''' Forwards the session of the owning object so callers can reach it from the interface.
        ''' </summary>
        Public ReadOnly Property SPFSession() As Administration.SPFSession
            Get
                Return Me.IObject.SPFSession
            End Get
        End Property


		''' <summary>
		''' The value is read and written as a display string through the property collection, so no
		''' type conversion happens here.
		''' </summary>
		Public Property IsComparisonGraphDef() As String
			Get
				Return Me.Properties("IsComparisonGraphDef").ToDisplayString
			End Get
			Set(ByVal value As String)
				Me.Properties("IsComparisonGraphDef").SetValue(value)
			End Set
		End Property


		Public Property GraphDefn() As String
			Get
				Return Me.Properties("GraphDefn").ToDisplayString
			End Get
			Set(ByVal value As String)
				Me.Properties("GraphDefn").SetValue(value)
			End Set
		End Property

#End Region

#Region "Constants"
        Const GRAPHDEFN_PROP As String = "GraphDefn"

        ''' <summary>
        ''' Return the start interface def of the graph .
        ''' </summary>
        Public Function GetStartingInterface() As String

            Dim strRet As String = ""
            Dim strComplexGraphDef As String = Me.Properties(GRAPHDEFN_PROP).ToDisplayString
            ' An empty GraphDefn splits into one empty token, and the method then returns an empty
            ' string. For "IA/x,R1/E1/S1" the first token is "IA/x", so the method returns "IA"
            ' and ignores the later tokens.
            Dim arrstrComplexGraphDef As String() = strComplexGraphDef.Split(CChar(","))
            Dim intI As Integer = 0
            For Each strItem As String In arrstrComplexGraphDef
                intI = intI + 1
                If intI = 1 Then
                    Dim arrstrItem As String() = strItem.Split(CChar("/"))
                    strRet = arrstrItem(0)
                End If
            Next
            Return strRet

        End Function

        ''' <summary>
        ''' Parses the graph deifinition string.
        ''' </summary>
        Public Function GetGraphDefDetails() As SortedList

            Dim objList As New SortedList
            Dim strTokenGraphDef As String = Me.Properties(GRAPHDEFN_PROP).ToDisplayString
            Dim arrstrComplexGraphDef As String() = strTokenGraphDef.Split(CChar(","))
            Dim intI As Integer = 0
            For Each strItem As String In arrstrComplexGraphDef
                intI = intI + 1
                ' Keys are the 1-based token positions, so the first detail is stored under 2. For
                ' "IA,R1/E1/S1,R2/E2/S2" the list holds keys 2 and 3, in graph order. A definition
                ' with only the starting token yields an empty list.
                If intI > 1 Then
                    Dim obj As New IDirectedGraphDefDetail(strItem)
                    objList.Add(intI, obj)
                End If
            Next

            Return objList

        End Function
#End Region

#Region "Class definition"

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

#End Region


    End Class

    ''' <summary>
    ''' Handles the relationship and edge def for each graph item.
    ''' </summary>
    Public Class IDirectedGraphDefDetail

        Private mstrRelDefName As String
        Private mstrEdgeDefName As String
        Private mstrStartingEdgeDefName As String

        Public Property RelDefName() As String
            Get
                Return mstrRelDefName
            End Get
            Set(ByVal value As String)
                mstrRelDefName = value
            End Set
        End Property


        Public Property EdgeDefName() As String
            Get
                Return mstrEdgeDefName
            End Get
            Set(ByVal value As String)
                mstrEdgeDefName = value
            End Set
        End Property

        Public Property StartingEdgeDefName() As String
            Get
                Return mstrStartingEdgeDefName
            End Get
            Set(ByVal value As String)
                mstrStartingEdgeDefName = value
            End Set
        End Property

        ''' <summary>
        ''' Expects the three-part RelDef/EdgeDef/StartingEdgeDef layout. A token with fewer than
        ''' two slashes throws IndexOutOfRangeException, and any parts after the third are dropped.
        ''' </summary>
        Public Sub New(ByVal pstrSet As String)

            Dim arrstrRelDefnItem As String() = pstrSet.Split(CChar("/"))

            Me.RelDefName = arrstrRelDefnItem(0)
            Me.EdgeDefName = arrstrRelDefnItem(1)
            Me.StartingEdgeDefName = arrstrRelDefnItem(2)

        End Sub

    End Class


End Namespace
