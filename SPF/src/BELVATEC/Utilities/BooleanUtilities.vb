' Maps loose truthy text, booleans and check-box states onto Boolean or the integer flags 1 and 0,
' with 2 kept for an indeterminate check state. The string overloads share one rule: "TRUE", "+"
' and "1" mean true, compared after ToUpper so "true" also matches. Nothing and every other text
' mean false.
Namespace SPF.Utilities
Public Class BooleanUtilities

    Public Shared Function ConvertToBoolean(ByVal pstrValue As String) As Boolean
        If pstrValue Is Nothing Then Return False
        If pstrValue.ToUpper = "TRUE" Or
                pstrValue.ToUpper = "+" Or
                pstrValue.ToUpper = "1" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function ConvertToBooleanAsInteger(ByVal pblnValue As Boolean) As Integer
        If pblnValue = True Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Public Shared Function ConvertToBooleanAsInteger(ByVal pstrValue As String) As Integer
        ' Routes through the Boolean overload, so text always gives 1 or 0; for example "yes"
        ' gives 0.
        If pstrValue Is Nothing Then Return ConvertToBooleanAsInteger(False)
        If pstrValue.ToUpper = "TRUE" Or
                pstrValue.ToUpper = "+" Or
                pstrValue.ToUpper = "1" Then
            Return ConvertToBooleanAsInteger(True)
        Else
            Return ConvertToBooleanAsInteger(False)
        End If
    End Function

    Public Shared Function ConvertToBooleanAsInteger(ByVal ptypCheckState As Global.System.Windows.Forms.CheckState) As Integer
        ' A value outside the three CheckState members matches no case, and the function then
        ' returns Integer's default, 0.
        Select Case ptypCheckState
            Case Global.System.Windows.Forms.CheckState.Checked
                Return 1
            Case Global.System.Windows.Forms.CheckState.Indeterminate
                Return 2
            Case Global.System.Windows.Forms.CheckState.Unchecked
                Return 0
        End Select
    End Function

End Class
End Namespace
