' Orders relationship objects first by the OrderValue property of their IRel interface. On a tie,
' it compares the names of the ends that the two relationships do not share. Arguments that are
' not IObject compare equal.
Imports SPF.Client.Schema.Interface
Namespace Schema.Model
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary> A special comparer which is used to sort relationships so that they appear in the
    ''' same order as they are listed within the assembly. </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class RelComparer

        Implements IComparer

        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            If TypeOf x Is IObject And TypeOf y Is IObject Then
                Return Compare(DirectCast(x, IObject), DirectCast(y, IObject))
            Else
                Return 0
            End If
        End Function

        Function Compare(ByVal x As IObject, ByVal y As IObject) As Integer
            Dim lngResults As Integer
            Dim objEnd1 As IObject
            Dim objEnd2 As IObject

            objEnd1 = Nothing
            objEnd2 = Nothing

            Dim objSortX, objSortY As Object

            ' Every object compared must expose IRel with an OrderValue property, since Item is
            ' used without a Contains check; Comparer.Default places Nothing before any value.
            objSortX = x.Interfaces.Item("IRel").Properties.Item("OrderValue").ToObject
            objSortY = y.Interfaces.Item("IRel").Properties.Item("OrderValue").ToObject
            lngResults = Comparer.Default.Compare(objSortX, objSortY)

            If lngResults = 0 Then
                Dim objRelY As IRel
                With DirectCast(x.Interfaces.Item("IRel"), IRel)
                    objRelY = DirectCast(y.Interfaces.Item("IRel"), IRel)
                    ' Finds which end UID the two relationships share and takes the opposite end
                    ' of each; for example, x linking A to B and y linking A to C share A, so the
                    ' ends B and C are compared.
                    If .UID1 = objRelY.UID1 Then
                        objEnd1 = .GetEnd2
                        objEnd2 = objRelY.GetEnd2
                    ElseIf .UID1 = objRelY.UID2 Then
                        objEnd1 = .GetEnd2
                        objEnd2 = objRelY.GetEnd1
                    ElseIf .UID2 = objRelY.UID1 Then
                        objEnd1 = .GetEnd1
                        objEnd2 = objRelY.GetEnd2
                    ElseIf .UID2 = objRelY.UID2 Then
                        objEnd1 = .GetEnd1
                        objEnd2 = objRelY.GetEnd1
                    End If
                End With
                ' Names are compared with Comparer.Default, so the tie-break follows the current
                ' culture's string ordering.
                lngResults = Comparer.Default.Compare(objEnd1.Name, objEnd2.Name)
            End If

            Return lngResults

        End Function

    End Class
End Namespace
