' Declares process control in two forms. ISPEProcessWrapper launches a file, with or without
' arguments, and reports a main module file name and directory. ISPESingleProcessWrapper stands
' for one process, and its factory hands out a wrapper on each Create call.
Imports System.Diagnostics
Imports System.IO

Namespace Wrappers.ProcessWrapper
    Public Interface ISPEProcessWrapper
        Sub StartProcess(ByVal pstrFilePath As String)
        Sub StartProcess(ByVal pstrFilePath As String, ByVal pstrArguments As String)

        ReadOnly Property ProcessMainModuleFileName() As String
        ReadOnly Property ProcessMainModuleDirectory() As String

    End Interface

    ''' <summary>
    ''' These members match those of System.Diagnostics.Process, where StartInfo is filled in before
    ''' Start.
    ''' </summary>
    Public Interface ISPESingleProcessWrapper
        ReadOnly Property StartInfo() As ProcessStartInfo
        Sub Start()

        ReadOnly Property StandardError() As StreamReader
        ReadOnly Property StandardInput() As StreamWriter
        ReadOnly Property StandardOutput() As StreamReader

        ReadOnly Property HasExited() As Boolean
        ReadOnly Property ExitCode() As Integer

        Sub Kill()
        Sub Close()
        Sub WaitForExit()
    End Interface

    Public Interface ISPESingleProcessWrapperFactory
        Function Create() As ISPESingleProcessWrapper
    End Interface
End Namespace
