Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Test fixture: answers the client's SOAP ProcessRequest calls on 127.0.0.1 with the reply the
''' test's Answer function gives for each Query, and keeps every Query it received.
''' </summary>
Public NotInheritable Class FakeServer
    Implements IDisposable

    Public ReadOnly Port As Integer
    ''' <summary>
    ''' The serving thread adds to Requests while the test thread reads it, so every access locks
    ''' the list.
    ''' </summary>
    Public ReadOnly Requests As New List(Of XmlElement)
    Public Answer As Func(Of XmlElement, String)
    Private ReadOnly mobjListener As New HttpListener
    Private ReadOnly mobjThread As Thread

    Public Sub New(ByVal pobjAnswer As Func(Of XmlElement, String))
        Answer = pobjAnswer
        ' Binding a TCP listener to port 0 lets the system choose a free port; it is released
        ' again so that HttpListener can take it.
        Dim objProbe As New TcpListener(IPAddress.Loopback, 0)
        objProbe.Start()
        Port = CType(objProbe.LocalEndpoint, IPEndPoint).Port
        objProbe.Stop()
        mobjListener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        mobjListener.Start()
        ' A background thread, so a GetContext that is still blocked never keeps the test process
        ' alive.
        mobjThread = New Thread(AddressOf Serve) With {.IsBackground = True}
        mobjThread.Start()
    End Sub

    Private Sub Serve()
        While mobjListener.IsListening
            Dim objContext As HttpListenerContext
            Try
                ' GetContext throws once Dispose closes the listener, and the thread then ends.
                objContext = mobjListener.GetContext()
            Catch ex As Exception
                Return
            End Try
            ' Any GET (the server's ping.html) is answered 200 with an empty page.
            Dim strBody As String = ""
            Dim intStatus As Integer = 200
            If objContext.Request.HttpMethod = "POST" Then
                Dim objEnvelope As New XmlDocument
                objEnvelope.Load(objContext.Request.InputStream)
                ' The request element is matched by local name at any depth, so namespace prefixes
                ' do not matter; Query itself must have no namespace to match.
                Dim nodQuery As XmlElement = CType(objEnvelope.SelectSingleNode("//*[local-name()='request']/Query"), XmlElement)
                SyncLock Requests
                    Requests.Add(nodQuery)
                End SyncLock
                Dim strReply As String = Answer(nodQuery)
                ' A reply that starts with <Fault> becomes a SOAP fault with status 500.
                If strReply.StartsWith("<Fault>") Then
                    intStatus = 500
                    ' Substring(7) drops the seven characters of the <Fault> tag, leaving only the
                    ' fault text.
                    strBody = "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & strReply.Substring(7) & "</faultstring></soap:Fault>"
                Else
                    ' Other replies are wrapped as ProcessRequestResult; the empty xmlns on Reply
                    ' resets the default namespace, so Reply and its children stay without a
                    ' namespace.
                    strBody = "<ProcessRequestResponse xmlns=""http://localhost/SPF40Server/""><ProcessRequestResult>" &
                              strReply.Replace("<Reply>", "<Reply xmlns="""">") & "</ProcessRequestResult></ProcessRequestResponse>"
                End If
                strBody = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & strBody & "</soap:Body></soap:Envelope>"
                objContext.Response.ContentType = "text/xml; charset=utf-8"
            End If
            Dim arrBytes As Byte() = Encoding.UTF8.GetBytes(strBody)
            objContext.Response.StatusCode = intStatus
            ' ContentLength64 is the UTF-8 byte count, which can differ from the string length.
            objContext.Response.ContentLength64 = arrBytes.Length
            objContext.Response.OutputStream.Write(arrBytes, 0, arrBytes.Length)
            objContext.Response.Close()
        End While
    End Sub

    Public Function LastRequest(ByVal pstrMethod As String) As XmlElement
        SyncLock Requests
            ' Gives the latest request whose Method element has the given text, or Nothing when
            ' there is none.
            Return Requests.LastOrDefault(Function(q) q.SelectSingleNode("Method").InnerText = pstrMethod)
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes the pending GetContext throw, which ends the serving loop.
        mobjListener.Close()
    End Sub
End Class
