' Defines the message contracts for a streamed file upload. The file name and session ID travel as
' message headers, and the file contents travel as the single body stream. The response returns a
' success flag, an error message and a file path.
Imports System.ServiceModel
Imports System.IO

Namespace SPF.Common.FileService.Contracts
  ''' <summary>
  ''' http://msdn.microsoft.com/en-us/library/ms751462.aspx
  ''' </summary>
  <MessageContract()> _
  Public Class UploadFileRequest : Implements IDisposable
    <MessageHeader()> _
    Public FileName As String
    <MessageHeader()> _
    Public SessionID As String
    <MessageBodyMember()> _
    Public FileData As Stream

    ''' <summary>
    ''' Closes the stream and clears the field, so a second Dispose call finds Nothing and does
    ''' nothing.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
      If Me.FileData IsNot Nothing Then
        Me.FileData.Close()
        Me.FileData = Nothing
      End If
    End Sub
  End Class

  ''' <summary>
  ''' http://msdn.microsoft.com/en-us/library/ms751462.aspx
  ''' </summary>
  <MessageContract()> _
  Public Class UploadFileResponse
    <MessageHeader()> _
    Public FileUploaded As Boolean
    <MessageHeader()> _
    Public ErrorMsg As String
    <MessageBodyMember()> _
    Public FilePath As String
  End Class
End Namespace
