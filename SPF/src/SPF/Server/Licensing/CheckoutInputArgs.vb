' Data contract that carries user and host names, a FromTool flag and a caller label for checkout.
Imports System.Runtime.Serialization

Namespace SPF.Server.Licensing
  <DataContract()> Public Class CheckoutInputArgs
    <DataMember()> Property UserName As String
    <DataMember()> Property HostName As String
    <DataMember()> Property FromTool As Boolean
    <DataMember()> Property CalledFrom As String
  End Class
End Namespace
