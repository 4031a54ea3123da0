Imports SPF.Common
Imports System.Runtime.InteropServices

''' <summary>
''' This interface has its own GUID, separate from the compression interface. Late-bound callers
''' depend on it and on the DispIds staying fixed.
''' </summary>
<CLSCompliant(False)> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
<Guid("cca10859-e6e7-435d-846b-0ccb5627598b")> _
Public Interface _DownloadTransaction

    ''' <summary>
    ''' Download a file from the web to one of our temp directories
    ''' </summary>
    ''' <param name="pstrFileDownloadURL">URL to take file from</param>
    <DispId(1)> _
    Sub DownloadFile(ByVal pstrFileDownloadURL As String, ByVal pstrDownloadPath As String)

    <DispId(2)> _
    Sub DownloadFile(ByVal pstrFileDownloadURL As String, ByVal pstrDownloadPath As String, ByVal pblnKeepFileCompressed As Boolean)

End Interface
