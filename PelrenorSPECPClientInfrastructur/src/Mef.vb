''' <summary>
''' Mef container declaration
''' </summary>
Module Mef
    ''' <summary>
    ''' Shared composition container; stays Nothing until something assigns it.
    ''' </summary>
    Public MefContainer As System.ComponentModel.Composition.Hosting.CompositionContainer
End Module
