Namespace SPF.SmartComponentModel

#Region " Interfaces "

#Region " ISmartControlList "

#Region " Comments "

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Lists the available Object controls.
    ''' </summary>
    ''' --------------------------------------------------------------------------------

#End Region

    Public Interface ISmartControl


#Region " Events... "

        ''' <summary>
        ''' Passes an unexpected exception to listeners through ExceptionEventArgs, along with the
        ''' sender that raised the event.
        ''' </summary>
        Event UnexpectedError(ByVal sender As System.Object, ByVal e As ExceptionEventArgs)

#End Region

#Region " Properties... "

        ''' <summary>
        ''' Read-only, so callers work with the item collection it returns and cannot replace it.
        ''' </summary>
        ReadOnly Property SmartControlItems() As ISmartControlItemCollection

#End Region

    End Interface

#End Region

#End Region

End Namespace
