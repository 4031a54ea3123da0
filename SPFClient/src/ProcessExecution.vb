' Opens a URI or file through Process.Start after refusing targets that end in .exe or .bat. The
' second overload validates its arguments and, when the URI contains "&", has the session replace
' conditions in it for the given object and domain. It then goes through the same checks.
Imports System.Diagnostics
Imports System.ComponentModel
Public Class ProcessExecution
    Implements IProcessExecution
    Public Sub LaunchUri(ByVal pstrUri As String) Implements IProcessExecution.LaunchUri
        Dim lstrUri As String
        If String.IsNullOrEmpty(pstrUri) Then
            Throw New ArgumentNullException("pstrUri")
        End If
        ' Trailing quotes, apostrophes and spaces are stripped before the extension test. A quoted
        ' path such as "x.bat" followed by a space therefore still ends in .bat and is refused.
        lstrUri = pstrUri.TrimEnd(""""c, " "c, "'"c).Trim
        If lstrUri.EndsWith(".exe") Then
            Throw New SPFException(16459, lstrUri)
        End If
        If lstrUri.EndsWith(".bat") Then
            Throw New SPFException(16458, lstrUri)
        End If
        If lstrUri.Length > 0 Then
            Try
                Process.Start(lstrUri)
            Catch ex As Exception
                If TypeOf (ex) Is Win32Exception Then
                    ' That specific Win32 message becomes an ApplicationException carrying
                    ' resource 40000, or a fallback text when the resource is empty. Every other
                    ' failure is wrapped in SPFException 16457 with the URI.
                    If ex.Message = "Unknown error (0x80041002)" Then
                        Dim strMessage As String = Resources.SPFResources.GetString(40000)
                        If String.IsNullOrEmpty(strMessage) Then
                            strMessage = "No program on this computer is mapped to the specified URL protocol."
                        End If
                        Throw New ApplicationException(strMessage)
                    End If
                End If
                Throw New SPFException(16457, New String() {lstrUri}, ex)
            End Try
        End If

    End Sub

    Public Sub LaunchUri(ByVal pstrUri As String, ByVal pstrOBID As String, ByVal pstrDomainUID As String, ByVal pobjSPFSession As Administration.IDTCSPFSession) Implements IProcessExecution.LaunchUri
        If String.IsNullOrEmpty(pstrUri) Then
            Throw New ArgumentNullException("pstrUri")
        End If
        If String.IsNullOrEmpty(pstrOBID) Then
            Throw New ArgumentNullException("pstrOBID")
        End If
        If pobjSPFSession Is Nothing Then
            Throw New ArgumentNullException("pobjSPFSession")
        End If
        If pstrUri.Contains("&") Then
            pstrUri = pobjSPFSession.ReplaceConditions(pstrUri, pstrOBID, pstrDomainUID)
        End If
        LaunchUri(pstrUri)

    End Sub
End Class
