' A text log built on StreamWriter. The constructor opens the file at the given path, replacing
' any existing file, and writes a header. The String overload of Write can prefix each entry with
' the long date and time.
Imports System.IO
Imports System
Namespace System.ProcessLogging
Public Class ProcessLog
    Inherits StreamWriter

    Private mstrProcessName As String
    Private mblnIncludeDateTime As Boolean

    Public Sub New(ByVal pstrProcessName As String, ByVal pblnIncludeDateTime As Boolean, ByVal pstrFullPath As String)
        MyBase.New(pstrFullPath)
        mstrProcessName = pstrProcessName
        mblnIncludeDateTime = pblnIncludeDateTime
        ' MyBase.Write bypasses the override, so the header never carries a timestamp.
        MyBase.Write("Progress Log File - " & mstrProcessName & " - " & pstrFullPath)
        MyBase.Write(NewLine)
    End Sub

    Public Overrides Sub Write(ByVal pstrOutput As String)
        If mblnIncludeDateTime = True Then pstrOutput = DateTime.Now.ToLongDateString & " " & DateTime.Now.ToLongTimeString & " - " & pstrOutput
        MyBase.Write(pstrOutput)
    End Sub

End Class
End Namespace
