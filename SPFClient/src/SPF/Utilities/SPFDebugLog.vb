' Appends debug text to SPFClient.log in a shared directory, filtered by a shared debug level.
' Initialise copies the directory and level from a connection; until it runs, the directory is
' "c:\" and the level is 0, so only messages of level 0 or lower are written. The exception
' overload turns an exception into an array of lines and hands it to the array overload. Each
' write opens the file in append mode, writes a timestamp, the lines and a blank separator line,
' then closes the file.
Imports SPF.Client
Imports System.IO
Namespace Global.SPF.Utilities
	Public Class SPFDebugLog
		Private Shared mstrDebugLogDir As String = "c:\"
        Private Shared mintDebugLevel As Integer = 0

        Public Shared ReadOnly Property DebugLogDir() As String
            Get
                Return mstrDebugLogDir
            End Get
        End Property

        Public Shared ReadOnly Property DebugLevel() As Integer
            Get
                Return mintDebugLevel
            End Get
        End Property

		Public Shared Sub Initialise(ByVal pobjConnection As SPF.Client.Administration.SPFConnection)
			' A missing directory throws SPFException 6116, and the level stays as it was because
			' the assignment below is not reached.
			If Directory.Exists(pobjConnection.DebugLogDirectory) Then
				mstrDebugLogDir = pobjConnection.DebugLogDirectory
			Else
				Throw New SPF.Client.SPFException(6116, New String() {"Name = Debug Directory", "Location = " & pobjConnection.DebugLogDirectory})
			End If
			mintDebugLevel = pobjConnection.DebugLevel
        End Sub

        Public Shared Sub Write(ByVal pintDebugLevel As Integer, ByVal pobjException As Exception)
            Dim strError As String = "N/A"
            ' A message is written only when the configured level is at least its own level; with
            ' level 2 configured, levels 0 to 2 are written and 3 is dropped.
            If mintDebugLevel >= pintDebugLevel Then
                Dim lintParam As Integer = 0
                Dim lintUpper As Integer = 3
                Dim lstrDebug(lintUpper) As String
                ' The type comparison is exact, so a type derived from SPFException does not match
                ' and the error number stays "N/A".
                If pobjException.GetType.Equals(GetType(SPF.Client.SPFException)) Then
                    strError = CType(pobjException, SPF.Client.SPFException).Number.ToString
                End If
                lstrDebug(0) = "Error No: " & strError
                lstrDebug(1) = "Name: " & pobjException.GetType.FullName
				lstrDebug(2) = "Message: " & pobjException.Message
				lstrDebug(3) = "Stack Trace: " & pobjException.StackTrace
                If pobjException.GetType.Equals(GetType(SPF.Client.SPFException)) Then
                    Dim lobjEnumerator As IEnumerator = CType(pobjException, SPF.Client.SPFException).Parameters.GetEnumerator()
                    Do While lobjEnumerator.MoveNext
                        lintParam = lintParam + 1
                        ' The array grows by one slot per parameter; with two parameters, slots 4
                        ' and 5 receive "Parameter 1" and "Parameter 2".
                        ReDim Preserve lstrDebug(lintUpper + 1)
                        lintUpper = lstrDebug.GetUpperBound(0)
                        lstrDebug(lintUpper) = "Parameter " & lintParam & ": " & CType(lobjEnumerator.Current, SPF.Client.SPFException.SPFParameter).Info
                    Loop
                End If
                Write(pintDebugLevel, lstrDebug)
            End If
        End Sub

		Public Shared Sub Write(ByVal pintDebugLevel As Integer, ByVal pstrDebug() As String)
			If mintDebugLevel >= pintDebugLevel Then
                ' The True argument opens the file for appending, so earlier entries are kept.
                Dim lobjStreamWriter As New StreamWriter(mstrDebugLogDir & "\SPFClient.log", True)
                lobjStreamWriter.WriteLine("DateTime: " & DateTime.Now)
                Dim lobjEnumerator As IEnumerator = pstrDebug.GetEnumerator()
                Do While lobjEnumerator.MoveNext
                    lobjStreamWriter.WriteLine(CStr(lobjEnumerator.Current))
                Loop
                lobjStreamWriter.WriteLine("")
				lobjStreamWriter.Flush()
				lobjStreamWriter.Close()
			End If
		End Sub

		Public Shared Sub Write(ByVal pintDebugLevel As Integer, ByVal pstrDebug As String)
			If mintDebugLevel >= pintDebugLevel Then
                Dim lobjStreamWriter As New StreamWriter(mstrDebugLogDir & "\SPFClient.log", True)
                lobjStreamWriter.WriteLine("DateTime: " & DateTime.Now)
                lobjStreamWriter.WriteLine(pstrDebug)
                lobjStreamWriter.WriteLine("")
				lobjStreamWriter.Flush()
				lobjStreamWriter.Close()
			End If
		End Sub

	End Class
End Namespace
