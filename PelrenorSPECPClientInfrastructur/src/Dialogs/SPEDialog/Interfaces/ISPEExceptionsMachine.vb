' Exposes an inner exception as text and the exception details as a whole XML document.
Imports System.Xml

Namespace Dialogs.SPEDialog.Interfaces
    Public Interface ISPEExceptionsMachine
        ReadOnly Property InnerException() As String
        ReadOnly Property ExceptionsXML() As XmlDocument
    End Interface
End Namespace
