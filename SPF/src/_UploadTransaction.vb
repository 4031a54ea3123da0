Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Runtime.InteropServices

''' <summary>
''' IDispatch-only COM interface, so callers invoke members late-bound by the DispIds below, and
''' those numbers must stay stable.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
<Guid("cca10859-e6e7-435d-846b-0ccb5627598a")>
<CLSCompliant(False)>
Public Interface _UploadTransaction
    <DispId(1)> Property Timeout() As Integer
    <DispId(2)> Sub StartTransaction(ByVal pstrSessionID As String, ByVal pstrTargetURL As String)
    <DispId(3)> Sub AddFile(ByVal pstrFilePath As String)
    <DispId(4)> Sub EndTransaction(ByVal pblnRemoveLocalFiles As Boolean)
    ''' <summary>
    ''' This AddFile overload has its own DispId, 5, so late-bound callers can reach each overload
    ''' by number.
    ''' </summary>
    <DispId(5)> Sub AddFile(ByVal pstrFilePath As String, pstrTargetFileName As String)
End Interface
