Namespace AboutBox.Interfaces
    ''' <summary>
    ''' Supplies the about window of the application or of a home module.
    ''' </summary>
    Public Interface ISPEAboutBox
        Function CreateAboutBox() As Pelrenor.UX.WPF.Controls.UxtAboutBox
    End Interface
End Namespace
