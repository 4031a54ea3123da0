' Carries one EdgeDefForRole to event handlers, so a handler sees the edge definition, parent
' object and cascade details through Relation; the Protected Friend constructor limits creation to
' this assembly and derived classes.
Namespace Schema.Model
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary> Event arguments which passes an EdgeDefForRole object </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class RelationEventArgs
        Inherits EventArgs

#Region "Member Variables"
        Private mobjRelation As EdgeDefForRole
#End Region
#Region "Construction and Initialization Code"
        Protected Friend Sub New(ByRef pobjRelation As EdgeDefForRole)
            mobjRelation = pobjRelation
        End Sub

#End Region
#Region "External Properties/Methods"
        Public ReadOnly Property Relation() As EdgeDefForRole
            Get
                Return mobjRelation
            End Get
        End Property

#End Region
    End Class
End Namespace
