Imports System.Runtime.InteropServices

Namespace SPF.Utilities

    ''' <summary>
    ''' Dual COM interface with a fixed GUID, callable through both the vtable and IDispatch.
    ''' </summary>
    <ComVisible(True), Guid("8CAC2DCC-3E2B-4D1C-BCED-CA504A5E5772")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ISecurityUtilities


        ''' <summary>
        ''' Checks the supplied password against a stored hash rather than a stored password.
        ''' </summary>
        Function VerifyPassword(ByVal pstrCorrectPasswordHash As String, _
                                ByVal pstrSuppliedPassword As String) As Boolean


        Function CreateHashFromPassword(ByVal pstrOriginalPassword As String) As String

    End Interface

End Namespace
