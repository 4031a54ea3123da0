' Data contract that returns a checkin's Boolean result and its time-taken string.
Imports System.Runtime.Serialization

Namespace SPF.Server.Licensing
  <DataContract()> Public Class CheckinOutputClass
    <DataMember()> Property ReturnValue As Boolean
    <DataMember()> Property TimeTaken As String
  End Class
End Namespace
