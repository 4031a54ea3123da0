' Parses a comma-separated list of slash-delimited filter criteria into objects and can rebuild
' the same text form. Each criterion holds up to nine positional fields: view def, edge, interface
' def, property def, operator, value, display text, unit of measure and a join flag.
' SPFDataListCriteriaCollection splits on commas and hands each piece to SPFDataListCrit, whose
' constructor splits on slashes. GetCriteriaPath writes the fields back in that same order.
' DisplayAs turns the operator and display text into a readable phrase.
Namespace SPF.Common

    Public Class SPFDataListCriteriaCollection

        Private mcolCriteriaCollection As ArrayList

        Public ReadOnly Property Criteria() As ArrayList
            Get
                Return mcolCriteriaCollection
            End Get
        End Property

        Public Sub New(ByVal pstrCriteriaString As String)
            mcolCriteriaCollection = New ArrayList

            ' An empty string gives an empty Criteria list rather than one blank criterion. A
            ' Nothing argument also compares equal to "" in VB, so it is skipped too.
            If Not pstrCriteriaString = "" Then

                ' Commas separate criteria and slashes separate fields, both here and in
                ' GetCriteriaPath, so field values must contain neither.
                For Each strCriteria As String In pstrCriteriaString.Split(","c)
                    mcolCriteriaCollection.Add(New SPFDataListCrit(strCriteria))
                Next

            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the text form with the fields in the constructor's index order 0 to 8. For
        ''' example, one criterion gives "V/E/I/P/=/5/five/m/ANDJOIN". Fields that were never set
        ''' come out empty, because concatenating Nothing yields an empty string.
        ''' </summary>
        Public Function GetCriteriaPath() As String

            Dim pathString As New System.Text.StringBuilder
            Dim path As String

            For Each crit As SPFDataListCrit In mcolCriteriaCollection

                pathString.Append(crit.ViewDefUID & "/")
                pathString.Append(crit.EdgeID & "/")
                pathString.Append(crit.InterfaceDefUID & "/")
                pathString.Append(crit.PropertyDefUID & "/")
                pathString.Append(crit.OperatorString & "/")
                pathString.Append(crit.CriteriaValueString & "/")
                pathString.Append(crit.CriteriaDisplayString & "/")
                pathString.Append(crit.UoM & "/")

                If crit.OrJoin Then
                    pathString.Append("ORJOIN")
                Else
                    pathString.Append("ANDJOIN")
                End If

                pathString.Append(",")

            Next

            path = pathString.ToString
            ' Drops the comma added after the last criterion. An empty collection returns an empty
            ' string.
            If path.Length > 0 Then path = path.Substring(0, path.Length - 1)

            Return path

        End Function

    End Class

    ''' <summary>
    ''' One parsed criterion. Any field whose slash-separated part is absent stays Nothing, and
    ''' OrJoin stays False.
    ''' </summary>
    Public Class SPFDataListCrit
        Private mstrViewDefUID As String
        Private mstrEdgeID As String
        Private mstrInterfaceDefUID As String
        Private mstrPropertyDefUID As String
        Private mstrOperator As String
        Private mstrCriteriaDisplay As String
        Private mstrCriteriaValue As String
        Private mstrUoM As String
        Private mblnOrJoin As Boolean

        Public ReadOnly Property UoM() As String
            Get
                Return mstrUoM
            End Get
        End Property

        Public ReadOnly Property CriteriaDisplayString() As String
            Get
                Return mstrCriteriaDisplay
            End Get
        End Property

        Public ReadOnly Property CriteriaValueString() As String
            Get
                Return mstrCriteriaValue
            End Get
        End Property

        Public ReadOnly Property OperatorString() As String
            Get
                Return mstrOperator
            End Get
        End Property

        Public ReadOnly Property PropertyDefUID() As String
            Get
                Return mstrPropertyDefUID
            End Get
        End Property

        Public ReadOnly Property InterfaceDefUID() As String
            Get
                Return mstrInterfaceDefUID
            End Get
        End Property

        Public ReadOnly Property ViewDefUID() As String
            Get
                Return mstrViewDefUID
            End Get
        End Property

        Public ReadOnly Property EdgeID() As String
            Get
                Return mstrEdgeID
            End Get
        End Property

        Public ReadOnly Property OrJoin() As Boolean
            Get
                Return mblnOrJoin
            End Get
        End Property

        ''' <summary>
        ''' Each field is read by position after splitting on '/', with one guard per index so that
        ''' short strings fill only the leading fields. For "V/E/I/P/=" the operator is "=", while
        ''' value, display and UoM remain Nothing. Any ninth part other than "ORJOIN"
        ''' (case-insensitive), including a missing one, means an AND join.
        ''' </summary>
        Public Sub New(ByVal pstrCriteria As String)
            If pstrCriteria.Split("/"c).Length > 0 Then _
            mstrViewDefUID = pstrCriteria.Split("/"c)(0)

            If pstrCriteria.Split("/"c).Length > 1 Then _
            mstrEdgeID = pstrCriteria.Split("/"c)(1)

            If pstrCriteria.Split("/"c).Length > 2 Then _
            mstrInterfaceDefUID = pstrCriteria.Split("/"c)(2)

            If pstrCriteria.Split("/"c).Length > 3 Then _
            mstrPropertyDefUID = pstrCriteria.Split("/"c)(3)

            If pstrCriteria.Split("/"c).Length > 4 Then _
            mstrOperator = pstrCriteria.Split("/"c)(4)

            If pstrCriteria.Split("/"c).Length > 5 Then _
            mstrCriteriaValue = pstrCriteria.Split("/"c)(5)

            If pstrCriteria.Split("/"c).Length > 6 Then _
            mstrCriteriaDisplay = pstrCriteria.Split("/"c)(6)

            If pstrCriteria.Split("/"c).Length > 7 Then _
            mstrUoM = pstrCriteria.Split("/"c)(7)

            If pstrCriteria.Split("/"c).Length > 8 Then _
            mblnOrJoin = (pstrCriteria.Split("/"c)(8).ToUpper = "ORJOIN")

        End Sub

        ''' <summary>
        ''' Wraps the display text in quotes after an English phrase for the operator; for example
        ''' "&gt;=" with display "10" gives "greater than or equal to '10'". Matching is
        ''' case-sensitive, so "LIKE" or any unlisted operator falls through to the empty string set
        ''' first.
        ''' </summary>
        Public Function DisplayAs() As String
            DisplayAs = String.Empty

            Select Case OperatorString
                Case "="
                    Return "equal to '" & mstrCriteriaDisplay & "'"
                Case ">"
                    Return "greater than '" & mstrCriteriaDisplay & "'"
                Case ">="
                    Return "greater than or equal to '" & mstrCriteriaDisplay & "'"
                Case "<"
                    Return "less than '" & mstrCriteriaDisplay & "'"
                Case "<="
                    Return "less than or equal to '" & mstrCriteriaDisplay & "'"
                Case "!="
                    Return "not equal to '" & mstrCriteriaDisplay & "'"
                Case "like"
                    Return "like '" & mstrCriteriaDisplay & "'"
            End Select
        End Function
    End Class

End Namespace
