' Event data that carries one XmlDocument, given at construction and exposed read-only through
' Document.
Imports System.Configuration
Namespace System.Configuration
Public Class ConfigurationEventArgs
    Inherits EventArgs

#Region " Member Variables "

    Private mobjXmlDocument As Xml.XmlDocument

#End Region

#Region " Constructors "

    Public Sub New(ByVal pobjXmlDocument As System.Xml.XmlDocument)
        ' The reference is stored as given, so handlers see any later changes made to that same
        ' document.
        mobjXmlDocument = pobjXmlDocument
    End Sub

#End Region

#Region " Properties "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the XmlDocument.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property Document() As System.Xml.XmlDocument
        Get
            Return mobjXmlDocument
        End Get
    End Property

#End Region

End Class
End Namespace
