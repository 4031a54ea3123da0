Namespace Authenciation.Interfaces
    ''' <summary>
    ''' Logs the user in at application start, from the command-line arguments.
    ''' </summary>
    Public Interface ISPEApplicationAuthenticator
        Function PerformLogin(pstrCommandLineArgs As String()) As Boolean
    End Interface
End Namespace
