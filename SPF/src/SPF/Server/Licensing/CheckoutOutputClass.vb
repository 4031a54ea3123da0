' Data contract that returns a checkout's Boolean result, a P2PEnabled flag, an error message and
' a time-taken string.
Imports System.Runtime.Serialization

Namespace SPF.Server.Licensing
  <DataContract()> Public Class CheckoutOutputClass
    <DataMember()> Property ReturnValue As Boolean
    <DataMember()> Property P2PEnabled As Boolean
    <DataMember()> Property ErrorMsg As String
    <DataMember()> Property TimeTaken As String
  End Class
End Namespace
