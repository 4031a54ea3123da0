' Carries one SPFMethodForRole to event handlers; the constructor is Protected Friend, so only
' this assembly or derived classes create it, and Method returns the stored reference read-only.
Namespace Schema.Model
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary> Event arguments which passes a SPFMethodForRole object </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class MethodEventArgs
        Inherits EventArgs

#Region "Member Variables"
        Private mobjMethod As SPFMethodForRole
#End Region

#Region "Construction and Initialization Code"
        ''' <summary>
        ''' ByRef only affects the call itself; the reference is copied into the field.
        ''' </summary>
        Protected Friend Sub New(ByRef pobjMethod As SPFMethodForRole)
            mobjMethod = pobjMethod
        End Sub

#End Region

#Region "External Properties/Methods"
        Public ReadOnly Property Method() As SPFMethodForRole
            Get
                Return mobjMethod
            End Get
        End Property

#End Region

    End Class
End Namespace
