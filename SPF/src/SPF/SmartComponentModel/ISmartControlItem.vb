Namespace SPF.SmartComponentModel

#Region " ISmartControlItem "

#Region " Comments "

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Defines a Smart Control Item.
    ''' </summary>
    ''' --------------------------------------------------------------------------------

#End Region

    Public Interface ISmartControlItem

#Region " Properties... "

        ''' <summary>
        ''' Each item exposes exactly one smart component through a read-only property, so an item
        ''' links the control's item collection to the component it holds.
        ''' </summary>
        ReadOnly Property SmartComponent() As ISmartComponent

#End Region

    End Interface

#End Region

End Namespace
