' Extends the dictionary-carrying event arguments with a writable Continue flag, so the raising
' code can read a handler's choice from the same instance after the event.
Imports SPF.Client.Schema.Collection
Namespace Schema.Model
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary> Event arguments which passes a IObjectDictionary of baseobjects together with an 
    ''' indicator as to whether to Continue or Cancel </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class BaseObjectsAndCancelEventArgs
        Inherits BaseObjectsEventArgs

#Region "Member Variables"
        Private mblnContinue As Boolean
#End Region
#Region "Construction and Initialization Code"

        ''' <summary>
        ''' pblnContinue is ByRef, but the Boolean is copied into mblnContinue, so later changes
        ''' through Continue do not reach the caller's variable; the caller must read the property
        ''' instead.
        ''' </summary>
        Public Sub New(ByRef pobjBaseCollection As IObjectDictionary, ByRef pblnContinue As Boolean)
            MyBase.New(pobjBaseCollection)
            mblnContinue = pblnContinue
        End Sub
#End Region
#Region "External Properties/Methods"

        Public Property [Continue]() As Boolean
            Get
                Return mblnContinue
            End Get
            Set(ByVal Value As Boolean)
                mblnContinue = Value
            End Set
        End Property

#End Region
    End Class
End Namespace
