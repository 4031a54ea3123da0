Imports System.Collections.Generic
Imports System.Windows

Namespace Services.ChangeTheme.Interfaces
    ''' <summary>
    ''' Represents a ChangeThemeHandler and allows to retrieve its Resources that should be used.
    ''' </summary>
    Public Interface ISPEChangeThemeHandler
        ''' <summary>
        ''' The Resources for the given Theme.
        ''' </summary>
        Function GetResourceDictionariesForTheme(pobjCurrentTheme As Classes.SPEThemeType) As List(Of ResourceDictionary)
    End Interface
End Namespace
