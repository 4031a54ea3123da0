Namespace Global.SPF.Server
    ''' <summary>
    ''' An exception rebuilt from a server's reply: its stack trace is text (the shape of 011's
    ''' SPF.Server.SerializableException, which ExceptionsMachine recognises by its full name).
    ''' </summary>
    Public Class SerializableException
        Inherits Exception

        Private ReadOnly mstrStackTrace As String

        Public Sub New(pstrMessage As String, pstrStackTrace As String)
            MyBase.New(pstrMessage)
            mstrStackTrace = pstrStackTrace
        End Sub

        Public Overrides ReadOnly Property StackTrace As String
            Get
                Return mstrStackTrace
            End Get
        End Property
    End Class
End Namespace
