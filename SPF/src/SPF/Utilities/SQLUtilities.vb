' Renders an IDbCommand as text for debugging, in three ways: command text plus parameters to the
' debug output, the same as a tab-separated string, or the SQL with parameter values put in place
' of their names. The first two share one formatting rule. String and Long values go through CStr.
' A String() value is joined with commas. Any other value is treated as an Object() whose items
' are Byte() arrays, and the casts throw for values of any other shape. WriteSQL uses its own
' substitution rules, and its one-argument overload passes -1 so that no single array element is
' chosen.
Namespace SPF.Utilities

    ''' <summary>
    ''' Utilities to inspect database commands
    ''' </summary>
    Public Class SQLUtilities

        ''' <summary>
        ''' Returns its argument unchanged.
        ''' </summary>
        Public Shared Function ConvertData(ByVal pstrName As String) As String
            Return pstrName
        End Function

        ''' <summary>
        ''' Write the command text and its parameters to the debug output
        ''' </summary>
        ''' <param name="value">command to write out</param>
        Public Shared Sub WriteParams(ByVal value As IDbCommand)
            Debug.WriteLine(value.CommandText)
            For Each lobjParam As IDbDataParameter In value.Parameters
                ' A value that is not a String, Long or String() has to be an Object() of Byte()
                ' arrays to get past the casts in the last branch.
                If TypeOf lobjParam.Value Is String Or TypeOf lobjParam.Value Is Long Then
                    Debug.WriteLine(lobjParam.ParameterName & " " & CStr(lobjParam.Value))
                ElseIf lobjParam.Value.GetType().Name = "String[]" Then
                    Dim lstrValues As String = String.Empty
                    For Each lstrValue As String In CType(lobjParam.Value, String())
                        ' A comma goes in only once something has been written, so {"a","b"} gives
                        ' "a,b", and {"","b"} gives "b" because the empty first item leaves the
                        ' result empty.
                        lstrValues = lstrValues & CStr(IIf(lstrValues = String.Empty, "", ",")) & lstrValue
                    Next
                    Debug.WriteLine(lobjParam.ParameterName & " (" & lstrValues & ")")
                Else
                    Dim lstrValues As String = String.Empty
                    For Each lobjValue As Object In CType(lobjParam.Value, Object())
                        Dim lstrBytes As String = String.Empty
                        For Each lbytValue As Byte In CType(lobjValue, Byte())
                            ' Bytes are joined as decimal numbers with no separator, so {1,23} and
                            ' {12,3} both give "123".
                            lstrBytes &= CStr(lbytValue)
                        Next
                        lstrValues = lstrValues & CStr(IIf(lstrValues = String.Empty, "", ",")) & lstrBytes
                    Next
                    Debug.WriteLine(lobjParam.ParameterName & " (" & lstrValues & ")")
                End If
            Next
        End Sub

        ''' <summary>
        ''' Write the command text and its parameters to a string
        ''' </summary>
        ''' <param name="value">command to write out</param>
        ''' <returns>command text followed by the parameters</returns>
        Public Shared Function WriteParamsAsString(ByVal value As IDbCommand) As String
            Dim lstrResult As String

            ' Breaks into an attached debugger only for commands containing this INSERT prefix;
            ' with no debugger attached, the check has no effect.
            If Debugger.IsAttached AndAlso value.CommandText.Contains("INSERT INTO DATAOBJPR(OBID,OBJOBID") Then
                Debugger.Break()
            End If

            lstrResult = value.CommandText
            For Each lobjParam As IDbDataParameter In value.Parameters
                If TypeOf lobjParam.Value Is String Or TypeOf lobjParam.Value Is Long Then
                    ' Each parameter follows a tab, so a command with one Long parameter reads
                    ' like "SELECT ...<tab>:p1 5".
                    lstrResult = lstrResult & vbTab & lobjParam.ParameterName & " " & CStr(lobjParam.Value)
                ElseIf lobjParam.Value.GetType().Name = "String[]" Then
                    Dim lstrValues As String = String.Empty
                    For Each lstrValue As String In CType(lobjParam.Value, String())
                        lstrValues = lstrValues & CStr(IIf(lstrValues = String.Empty, "", ",")) & lstrValue
                    Next
                    lstrResult = lstrResult & vbTab & lobjParam.ParameterName & " (" & lstrValues & ")"
                Else
                    Dim lstrValues As String = String.Empty
                    For Each lobjValue As Object In CType(lobjParam.Value, Object())
                        Dim lstrBytes As String = String.Empty
                        For Each lbytValue As Byte In CType(lobjValue, Byte())
                            lstrBytes &= CStr(lbytValue)
                        Next
                        lstrValues = lstrValues & CStr(IIf(lstrValues = String.Empty, "", ",")) & lstrBytes
                    Next
                    lstrResult = lstrResult & vbTab & lobjParam.ParameterName & " (" & lstrValues & ")"
                End If
            Next

            Return lstrResult
        End Function

        Public Shared Function WriteSQL(ByVal value As IDbCommand) As String
            Return WriteSQL(value, -1)
        End Function

        ''' <summary>
        ''' Write the command text with the parameter values in place of the parameter names
        ''' </summary>
        ''' <param name="value">command to write out</param>
        ''' <param name="pintParamArrayIndexOfInterest">index of the value to use for array parameters, -1 for all</param>
        ''' <returns>command text with the values</returns>
        Public Shared Function WriteSQL(ByVal value As IDbCommand, ByVal pintParamArrayIndexOfInterest As Integer) As String
            ' The trailing space lets a parameter at the very end of the text still match with the
            ' " " terminator.
            Dim lstrSQL As String = value.CommandText & " "
            ' A name is replaced only when one of these characters follows it, so ":p1" is not
            ' matched inside ":p10,".
            Dim larrTerminators As String() = {",", ")", " ", vbLf, vbCr}

            For Each lobjParam As IDbDataParameter In value.Parameters
                Dim lstrParamName As String = lobjParam.ParameterName
                ' Names without an @ or : prefix get ":" put in front, so "OBID" is searched for
                ' as ":OBID".
                If Not (lobjParam.ParameterName.StartsWith("@") OrElse lobjParam.ParameterName.StartsWith(":")) Then
                    lstrParamName = ":" & lstrParamName
                End If

                For Each lstrTerminator As String In larrTerminators
                    If lstrSQL.Contains(lstrParamName & lstrTerminator) Then
                        If lobjParam.Value.GetType() Is GetType(DBNull) Then
                            ' A DBNull value becomes two single quotes, an empty SQL string
                            ' literal.
                            lstrSQL = lstrSQL.Replace(lstrParamName & lstrTerminator, "''" & lstrTerminator)
                        ElseIf TypeOf lobjParam.Value Is Object() AndAlso pintParamArrayIndexOfInterest > -1 Then
                            Dim lstrValue As String = Nothing
                            If CType(lobjParam.Value, Object())(pintParamArrayIndexOfInterest) IsNot Nothing Then
                                lstrValue = CType(lobjParam.Value, Object())(pintParamArrayIndexOfInterest).ToString()
                            End If
                            lstrSQL = lstrSQL.Replace(lstrParamName & lstrTerminator, "'" & lstrValue & "'" & lstrTerminator)
                        ElseIf TypeOf lobjParam.Value Is Object() AndAlso CType(lobjParam.Value, Object()).Length = 1 Then
                            Dim lstrValue As String = Nothing
                            If CType(lobjParam.Value, Object())(0) IsNot Nothing Then
                                lstrValue = CType(lobjParam.Value, Object())(0).ToString()
                            End If
                            lstrSQL = lstrSQL.Replace(lstrParamName & lstrTerminator, "'" & lstrValue & "'" & lstrTerminator)
                        ElseIf TypeOf lobjParam.Value Is Object() Then
                            Dim lstrValues As String = ""
                            Dim larrValues As Object() = CType(lobjParam.Value, Object())
                            Dim lblnFirst As Boolean = True
                            For lintIndex As Integer = 0 To larrValues.Length - 1
                                If Not lblnFirst Then
                                    lstrValues &= ","
                                Else
                                    lblnFirst = False
                                End If
                                If larrValues(lintIndex) IsNot Nothing Then
                                    lstrValues &= larrValues(lintIndex).ToString()
                                End If
                            Next
                            ' A longer array keeps the parameter name and adds the unquoted values
                            ' in parentheses, so :ids with {1,2} becomes ":ids(1,2)". Because the
                            ' name is still in the text, the terminator loop keeps going.
                            lstrSQL = lstrSQL.Replace(lstrParamName & lstrTerminator, lstrParamName & "(" & lstrValues & ")" & lstrTerminator)
                        Else
                            ' Any other value is quoted through CStr, so 5 becomes '5'.
                            lstrSQL = lstrSQL.Replace(lstrParamName & lstrTerminator, "'" & CStr(lobjParam.Value) & "'" & lstrTerminator)
                        End If

                        'all occurrences of the parameter have been replaced
                        If lstrSQL.IndexOf(lstrParamName) = -1 Then
                            Exit For
                        End If
                    End If
                Next
            Next

            ' The result keeps the space added at the start.
            Return lstrSQL
        End Function

    End Class

End Namespace
