' Carries a client preferences XML element to event handlers, and ClientPrefs returns the same
' element that was given to the constructor.
Imports System.Xml

Public Class ClientConfigurationEventArgs
    Inherits EventArgs

    Private mnodClientPrefs As XmlElement = Nothing

    Public Sub New(ByRef pnodClientPrefs As XmlElement)
        mnodClientPrefs = pnodClientPrefs
    End Sub

    Public ReadOnly Property ClientPrefs() As XmlElement
        Get
            Return mnodClientPrefs
        End Get
    End Property
End Class
