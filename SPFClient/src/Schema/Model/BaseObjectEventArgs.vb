' Carries one IObject to event handlers; the constructor stores the reference, and the read-only
' BaseObject property returns that same object.
Imports SPF.Client.Schema.Interface
Namespace Schema.Model
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary> Event arguments which passes a single baseobject </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class BaseObjectEventArgs
        Inherits EventArgs

#Region "Member Variables"
        Private mobjBaseObject As IObject
#End Region
#Region "Construction and Initialization Code"
        ''' <summary>
        ''' ByRef has no lasting effect here: only the reference is copied into the field, and the
        ''' caller's variable is never reassigned.
        ''' </summary>
        Public Sub New(ByRef pobjBaseObject As IObject)
            mobjBaseObject = pobjBaseObject
        End Sub

#End Region
#Region "External Properties/Methods"
        Public ReadOnly Property BaseObject() As IObject
            Get
                Return mobjBaseObject
            End Get
        End Property

#End Region
    End Class
End Namespace
