Imports Microsoft.Practices.Prism.Events

Namespace SplashScreen.Events
    ''' <summary>
    ''' Event used to display a message on the Splash Screen.
    ''' </summary>
    Public Class SPESplashScreenMessageUpdateEvent
        Inherits CompositePresentationEvent(Of SPESplashScreenMessageUpdateEvent)

        ''' <summary>
        ''' The event type is also its payload: each publisher creates a new instance carrying
        ''' Message.
        ''' </summary>
        Public Property Message() As String

    End Class
End Namespace
