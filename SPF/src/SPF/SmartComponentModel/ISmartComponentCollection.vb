Imports System.Collections

Namespace SPF.SmartComponentModel

    ''' <summary>
    ''' A collection of smart components, reached by position or by name.
    ''' </summary>
    Public Interface ISmartComponentCollection
        Inherits ICollection

        ReadOnly Property Item(ByVal index As Integer) As ISmartComponent
        ReadOnly Property Item(ByVal name As String) As ISmartComponent

    End Interface

End Namespace
