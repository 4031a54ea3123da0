''' <summary>
''' Code side of the Credentials form. Its designer part sets only the caption and font scaling.
''' </summary>
Friend Class Credentials

End Class
