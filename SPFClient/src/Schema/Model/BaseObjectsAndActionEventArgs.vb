' Extends the dictionary-carrying event arguments with a MissingAttachmentsAction fixed when the
' arguments are built. The dictionary goes to the base class through MyBase.New, and the action is
' kept here. Handlers can read both values but can change neither.
Imports SPF.Client.Schema.Collection
Namespace Schema.Model
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary> Event arguments which passes a IObjectDictionary of baseobjects together with the
    ''' action to take for missing references </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class BaseObjectsAndActionEventArgs
        Inherits BaseObjectsEventArgs

#Region "Member Variables"
        Private mtypMissingReferenceAction As MissingAttachmentsAction
#End Region
#Region "Construction and Initialization Code"
        ''' <summary>
        ''' MyBase.New has to be the first statement, so Collection is already set when the action
        ''' field is assigned.
        ''' </summary>
        Public Sub New(ByRef pobjBaseCollection As IObjectDictionary, ByVal ptypMissingReferenceAction As MissingAttachmentsAction)
            MyBase.New(pobjBaseCollection)
            mtypMissingReferenceAction = ptypMissingReferenceAction
        End Sub
#End Region
#Region "External Properties/Methods"
        Public ReadOnly Property MissingReferenceAction() As MissingAttachmentsAction
            Get
                Return mtypMissingReferenceAction
            End Get
        End Property

#End Region
    End Class
End Namespace
