Imports Microsoft.Practices


Namespace Events
    ''' <summary>
    ''' Class used to raise Command Line Change event in the prism/Unity framework.
    ''' </summary>
    Public Class SPFClientCommandLineChange
        Inherits Prism.Events.CompositePresentationEvent(Of SPFClientCommandLineChange)
        ''' <summary>
        ''' The event's payload type is this class, so the publisher sets CommandLineArgs on an
        ''' instance and passes that instance.
        ''' </summary>
        Property CommandLineArgs As String()
    End Class
End Namespace
