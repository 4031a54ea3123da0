' Sets the process-wide certificate validation callback that ServicePointManager uses for HTTPS
' requests.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography


Friend Class TransactionHelper

#Region " Call Back "

    Private Class AcceptAllCertificatePolicy

        Public Shared Function ValidateCertificate( _
            ByVal sender As Object, _
            ByVal certificate As X509Certificate, _
            ByVal chain As X509Chain, _
            ByVal sslPolicyErrors As SslPolicyErrors _
        ) As Boolean
            ' Despite the class name, a certificate passes only when the SSL policy reported no
            ' errors at all.
            Return sslPolicyErrors = SslPolicyErrors.None
        End Function

    End Class

#End Region

    Public Shared Sub AcceptSSLCertificatePolicy(ByVal pstrURL As String)
        ' The check is a substring match on the lowercased URL. Once set, the callback applies to
        ' every later request in the process.
        If pstrURL.ToLower().IndexOf("https") > -1 Then
            ' Only accept certificates without errors.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf TransactionHelper.AcceptAllCertificatePolicy.ValidateCertificate
        End If
    End Sub

End Class
