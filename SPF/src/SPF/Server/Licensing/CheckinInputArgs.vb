' Serializable data contract that carries a user name, host name and caller label for checkin.
Imports System.Net.NetworkInformation
Imports System.Runtime.Serialization

Namespace SPF.Server.Licensing
  <DataContract()> Public Class CheckinInputArgs
    <DataMember()> Property UserName As String
    <DataMember()> Property HostName As String
    <DataMember()> Property CalledFrom As String
  End Class
End Namespace
