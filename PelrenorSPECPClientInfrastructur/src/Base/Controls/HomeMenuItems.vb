Imports System.Collections.ObjectModel
Imports Pelrenor.UX.WPF.Controls

Namespace Base.Controls
    ''' <summary>
    ''' The entries of the home menu, observable so that a bound menu follows them.
    ''' </summary>
    Public Class HomeMenuItems
        Inherits ObservableCollection(Of HomeMenuItem)
    End Class
End Namespace
