Namespace Schema.Model
    ''' <summary>
    ''' Names the property whose read-only state or back colour changed.
    ''' </summary>
    Public Class PropertyEventArgs
        Inherits EventArgs

        Private mobjProperty As [Property]

        Public Sub New(ByVal pobjProperty As [Property])
            mobjProperty = pobjProperty
        End Sub

        Public ReadOnly Property [Property]() As [Property]
            Get
                Return mobjProperty
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Names the property whose value changed.
    ''' </summary>
    Public Class PropertyValueEventArgs
        Inherits PropertyEventArgs

        Public Sub New(ByVal pobjProperty As [Property])
            MyBase.New(pobjProperty)
        End Sub
    End Class
End Namespace
