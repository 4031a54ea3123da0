Imports System.Runtime.Serialization
Imports System.Xml.Linq

Namespace Global.Pelrenor.PPM.Common.Model.Interfaces

    ''' <summary>
    ''' A PPM data-transfer item: its identity, class and interface-to-property values.
    ''' </summary>
    Public Interface IPPMDTOBase
        Inherits IExtensibleDataObject

        ''' <summary>
        ''' The class def UID names the PPM class of this item; the InterfaceAndProperties map is
        ''' keyed by interface def UIDs.
        ''' </summary>
        ReadOnly Property ClassDefUID As String
        ''' <summary>
        ''' A two-level map: the outer key is an interface def UID, and the inner map takes a
        ''' property def UID within that interface to its value as a string. This matches the
        ''' interface-and-property argument pairs of the methods below.
        ''' </summary>
        ReadOnly Property InterfaceAndProperties As IDictionary(Of String, IDictionary(Of String, String))
        ReadOnly Property UID As String
        ReadOnly Property OBID As String
        ReadOnly Property XmlView As XElement
        Sub AddOrUpdateProperty(pstrInterfaceDefUID As String, pstrPropertyDefUID As String, pstrPropertyValue As String)
        ''' <summary>
        ''' Looks a property up by its def UID alone, with no interface to narrow it. The
        ''' two-argument overload names the interface as well.
        ''' </summary>
        Function GetPropertyValue(pstrPropertyDefUID As String) As String
        Function GetPropertyValue(pstrInterfaceDefUID As String, pstrPropertyDefUID As String) As String
        Sub AddInterface(pstrInterfaceDefUID As String)
        ''' <summary>
        ''' Follows the Try pattern: the Boolean tells whether a value was found, and rstrResult
        ''' carries that value.
        ''' </summary>
        Function TryGetPropertyValue(pstrInterfaceDefUID As String, pstrPropertyDefUID As String, ByRef rstrResult As String) As Boolean

    End Interface

    ''' <summary>A PPM object with the relationships at each of its ends, by relationship UID.</summary>
    Public Interface IPPMDTOObject
        Inherits IPPMDTOBase

        ''' <summary>
        ''' Both maps are keyed by relationship UID. Each value is an IPPMDTORel, whose End1 and
        ''' End2 lead to the objects at its ends.
        ''' </summary>
        ReadOnly Property End1Relationships As IDictionary(Of String, IPPMDTORel)
        ReadOnly Property End2Relationships As IDictionary(Of String, IPPMDTORel)

    End Interface

    ''' <summary>A PPM relationship between two objects.</summary>
    Public Interface IPPMDTORel
        Inherits IPPMDTOBase

        Property DefUID As String
        Property OrderValue As String
        Property UID1 As String
        Property UID2 As String
        Property End1 As IPPMDTOObject
        Property End2 As IPPMDTOObject

    End Interface

End Namespace
