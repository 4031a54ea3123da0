Imports System.Drawing

Namespace SPF.SmartComponentModel

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Provides a common interface for all attributes.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Interface ISmartAttribute
        Inherits System.IComparable

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The component to which this Attribute belongs.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property Parent() As ISmartComponent

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The Attribute's Name.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property Name() As String

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The Attribute's Display Name.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property DisplayName() As String

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates whether the Attribute is read-only.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        Property IsReadOnly() As Boolean

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates whether the Attribute is hidden from general exposure.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        Property IsHidden() As Boolean

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The current value of the Attribute.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        Property Value() As Object

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The display value of the current value of the Attribute.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        Property DisplayValue() As String

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The type of the Attribute.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property Type() As SmartAttributeTypes

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The attribute's BackColor
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        Property BackColor() As Color

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Provides a mechanism for getting a collection of components to populate an
        ''' enumerated list.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        Function GetEnumeratedList() As ISmartComponentCollection

    End Interface

End Namespace
