Imports System.Collections

Namespace SPF.SmartComponentModel

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Provides the ability to iterate through a write-once Attribute collection.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Interface ISmartAttributeEnumerator
        Inherits IEnumerator

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The Attribute that is currently pointed at.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property Attribute() As ISmartAttribute

    End Interface

End Namespace
