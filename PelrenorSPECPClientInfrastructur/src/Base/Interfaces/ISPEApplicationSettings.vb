Namespace Base.Interfaces
    ''' <summary>
    ''' Application-wide settings that the host exports: the product title, the name of the window
    ''' icon image and the application's about box (may be Nothing).
    ''' </summary>
    Public Interface ISPEApplicationSettings
        ReadOnly Property ProductTitle As String
        ReadOnly Property IconImageName As String
        ReadOnly Property AboutBox As Global.Pelrenor.SPECP.Client.Infrastructure.AboutBox.Interfaces.ISPEAboutBox
    End Interface
End Namespace
