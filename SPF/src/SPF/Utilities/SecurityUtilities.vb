Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text

Namespace SPF.Utilities

    ''' <summary>
    ''' Password hashing: the hash, not the password, is what the server stores and what the
    ''' client sends. The same password always gives the same hash (SHA-256 of its UTF-8 bytes,
    ''' in base 64), so hashes are compared as text.
    ''' </summary>
    <ComVisible(True), ClassInterface(ClassInterfaceType.None)>
    Public Class SecurityUtilities
        Implements ISecurityUtilities

        Public Shared Function CreateHashFromPassword(ByVal pstrOriginalPassword As String) As String
            Using lobjHash As SHA256 = SHA256.Create()
                Return Convert.ToBase64String(lobjHash.ComputeHash(Encoding.UTF8.GetBytes(If(pstrOriginalPassword, ""))))
            End Using
        End Function

        Public Shared Function VerifyPassword(ByVal pstrCorrectPasswordHash As String, ByVal pstrSuppliedPassword As String) As Boolean
            Return String.Equals(pstrCorrectPasswordHash, CreateHashFromPassword(pstrSuppliedPassword), StringComparison.Ordinal)
        End Function

        Private Function CreateHash(ByVal pstrOriginalPassword As String) As String Implements ISecurityUtilities.CreateHashFromPassword
            Return CreateHashFromPassword(pstrOriginalPassword)
        End Function

        Private Function Verify(ByVal pstrCorrectPasswordHash As String, ByVal pstrSuppliedPassword As String) As Boolean Implements ISecurityUtilities.VerifyPassword
            Return VerifyPassword(pstrCorrectPasswordHash, pstrSuppliedPassword)
        End Function

    End Class

End Namespace
