Option Strict On
Imports System.Web.Services.Protocols
Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Request bodies pass to the network unchanged. A reply whose first byte is 6 is gunzipped before
''' deserializing; any other reply passes through unchanged.
''' </summary>
Public Class SPFSoapExtension
    Inherits SoapExtension
    Private mobjnetworkStream As Stream
    Private mobjClientStream As Stream

    ''' <summary>
    ''' Initialize ignores the initializer, so each instance keeps no per-method state.
    ''' </summary>
    Public Overrides Function GetInitializer(ByVal methodInfo As LogicalMethodInfo, ByVal attribute As SoapExtensionAttribute) As Object
        Return DBNull.Value
    End Function

    Public Overrides Function GetInitializer(ByVal WebServiceType As Type) As Object
        Return DBNull.Value
    End Function

    Public Overrides Sub Initialize(ByVal initializer As Object)
    End Sub

    Public Overrides Sub ProcessMessage(ByVal message As System.Web.Services.Protocols.SoapMessage)
        Select Case message.Stage
            Case SoapMessageStage.BeforeSerialize

            Case SoapMessageStage.AfterSerialize
                AfterSerialize(message)

            Case SoapMessageStage.BeforeDeserialize
                BeforeDeserialize(message)

            Case SoapMessageStage.AfterDeserialize
                ' The reply has been read by now, so both streams chained for this call are
                ' closed.
                mobjClientStream.Close()
                mobjClientStream.Dispose()
                mobjnetworkStream.Close()
                mobjnetworkStream.Dispose()
            Case Else
                Throw New Exception("invalid stage")
        End Select
    End Sub

    'This method assigns two streams  one containing the serialized XML message and the other being returned to the client. 
    Public Overrides Function ChainStream(ByVal stream As System.IO.Stream) As System.IO.Stream
        ' The framework writes the request into, and reads the reply from, the memory stream
        ' returned here. The network stream is kept so both can be copied across.
        mobjnetworkStream = stream
        mobjClientStream = New IO.MemoryStream
        Return mobjClientStream
    End Function
    'This method set the stream position to the beginning of the stream
    'and copies the contents of the stream to the network stream
    Public Sub AfterSerialize(ByVal message As SoapMessage)
        ' The serializer leaves the position at the end, so without rewinding nothing would be
        ' copied.
        mobjClientStream.Position = 0
        Copy(mobjClientStream, mobjnetworkStream)
    End Sub
    'This method will look into the stream for the first byte. If it marks a compressed message, the message is uncompressed before it is deserialized
    Public Sub BeforeDeserialize(ByVal message As SoapMessage)
        Dim pGzip As System.IO.Compression.GZipStream
        Dim pTest(1) As Byte
        'Check the first byte for the compression marker
        mobjnetworkStream.Read(pTest, 0, 1)
        If pTest(0) = 6 Then
            pGzip = New System.IO.Compression.GZipStream(mobjnetworkStream, IO.Compression.CompressionMode.Decompress)
            Copy(pGzip, mobjClientStream)
            pGzip.Close()
            pGzip.Dispose()
        Else
            ' The byte already consumed for the check must be written back first, or the XML
            ' reaches the deserializer without its first character.
            mobjClientStream.Write(pTest, 0, 1)
            Copy(mobjnetworkStream, mobjClientStream)
        End If
        ' Rewind so the deserializer reads from the start of the reply.
        Me.mobjClientStream.Position = 0
    End Sub
    ''' <summary>
    ''' Copies until a read returns 0. Each read asks for at most as many bytes as the previous read
    ''' returned, so after a 300-byte read later reads request 300 or fewer.
    ''' </summary>
    Public Sub Copy(ByVal pobjFrom As IO.Stream, ByVal pobjTo As IO.Stream)
        Dim pBytes(1023) As Byte
        Dim pCount As Int32 = pBytes.Length

        'Read from the stream 1K at a time
        Do While pCount > 0
            pCount = pobjFrom.Read(pBytes, 0, pCount)
            If pCount = 0 Then
                Exit Do
            End If
            pobjTo.Write(pBytes, 0, pCount)
        Loop
    End Sub
End Class
