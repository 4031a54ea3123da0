' Rebuilds an exception chain as plain exceptions that keep the message, source, help link and
' stack trace text, and converts such chains to and from nested XML elements. FromException and
' FromXml both rebuild the inner exception first and then pass it as the new instance's inner
' exception. ToXml writes each inner exception as a child Exception element, which is the shape
' FromXml reads back. The original exception types are not kept.
Imports System
Imports System.Xml

Namespace SPF.Server
Public Class SerializableException
    Inherits Exception
    Private mblnStackTraceIsSet As Boolean
    Private mstrStackTrace As String

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
    Public Overrides ReadOnly Property Message() As String
        Get
            Return MyBase.Message
        End Get
    End Property
    ''' <summary>
    ''' Returns the recorded text once one has been set, because a rebuilt exception was never
    ''' thrown and its base trace would be empty.
    ''' </summary>
    Public Overrides ReadOnly Property StackTrace() As String
        Get
            If mblnStackTraceIsSet Then Return mstrStackTrace Else Return MyBase.StackTrace

        End Get
    End Property
    ''' <summary>
    ''' Nothing clears the flag, so StackTrace falls back to the base value; any other string, even
    ''' an empty one, replaces it.
    ''' </summary>
    Private Sub SetStackTrace(ByVal value As String)
        If value Is Nothing Then
            mblnStackTraceIsSet = False
            mstrStackTrace = value
        Else : mblnStackTraceIsSet = True
            mstrStackTrace = value
        End If
    End Sub
    Public Overloads Shared Function FromXml(ByVal pdomXml As XmlDocument) As SerializableException
        Return FromXml(CType(pdomXml.FirstChild, XmlElement))
    End Function
    Public Overloads Shared Function FromXml(ByVal pnodXml As XmlElement) As SerializableException
        Dim objInnerException As Exception = Nothing
        Dim objInnerNode As XmlElement

        ' A bare name in SelectSingleNode matches only a direct child Exception element, and only
        ' the first one if there are several.
        objInnerNode = CType(pnodXml.SelectSingleNode("Exception"), XmlElement)
        If objInnerNode IsNot Nothing Then
            objInnerException = FromXml(objInnerNode)
        End If
        FromXml = New SerializableException(pnodXml.GetAttribute("Message"), objInnerException)
        FromXml.HelpLink = pnodXml.GetAttribute("HelpLink")
        FromXml.Source = pnodXml.GetAttribute("Source")
        ' GetAttribute yields an empty string for a missing attribute, so a missing StackTrace
        ' still marks the trace as set, with empty text.
        FromXml.SetStackTrace(pnodXml.GetAttribute("StackTrace"))

    End Function
    Public Overloads Shared Function FromException(ByVal value As Exception) As SerializableException
        Dim objInnerException As Exception = Nothing

        If value.InnerException IsNot Nothing Then
            objInnerException = FromException(value.InnerException)
        End If
        FromException = New SerializableException(value.Message, objInnerException)
        FromException.HelpLink = value.HelpLink
        FromException.Source = value.Source
        FromException.SetStackTrace(value.StackTrace)

    End Function
    ''' <summary>
    ''' The element is created by a fresh document but is not appended to it.
    ''' </summary>
    Public Overloads Function ToXml() As XmlElement
        Return ToXml(Me, New XmlDocument())
    End Function

    Private Overloads Shared Function ToXml(ByVal pobjException As Exception, ByVal pobjExceptionDocument As XmlDocument) As XmlElement

        Dim nodExceptionElement As XmlElement
        nodExceptionElement = pobjExceptionDocument.CreateElement("Exception")

        nodExceptionElement.SetAttribute("Message", pobjException.Message)
        nodExceptionElement.SetAttribute("StackTrace", pobjException.StackTrace)
        nodExceptionElement.SetAttribute("HelpLink", pobjException.HelpLink)
        nodExceptionElement.SetAttribute("Source", pobjException.Source)
        If pobjException.InnerException IsNot Nothing Then
            nodExceptionElement.AppendChild(ToXml(pobjException.InnerException, pobjExceptionDocument))
        End If
        Return nodExceptionElement

    End Function

End Class

End Namespace
