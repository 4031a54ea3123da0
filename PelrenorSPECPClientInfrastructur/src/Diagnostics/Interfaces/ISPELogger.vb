' Logging contract with four levels, each with a second overload that takes a trace category
' string. Exception entries take the Exception object rather than a message.
Namespace Diagnostics.Interfaces
    Public Interface ISPELogger
        Sub Exception(pobjException As System.Exception)
        Sub Exception(pobjException As System.Exception, pstrTraceCategory As String)
        Sub Info(pstrMessage As String)
        Sub Info(pstrMessage As String, pstrTraceCategory As String)
        Sub Verbose(pstrMessage As String)
        Sub Verbose(pstrMessage As String, pstrTraceCategory As String)
        Sub Warning(pstrMessage As String)
        Sub Warning(pstrMessage As String, pstrTraceCategory As String)
    End Interface
End Namespace
