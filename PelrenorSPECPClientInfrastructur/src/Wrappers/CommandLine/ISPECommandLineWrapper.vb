' Command-line access: all arguments, the value of a named argument, and whether any arguments
' were given.
Namespace Wrappers.CommandLine
    Public Interface ISPECommandLineWrapper
        Function GetCommandLineArgs() As String()
        Function GetArgumentValue(pstrArgument As String) As String
        Function HasCommandLineArguments() As Boolean
    End Interface
End Namespace
