Imports System.ComponentModel
Imports System.Reflection
Imports Microsoft.Practices.Prism.ViewModel

Namespace Base.Classes

    ''' <summary>
    ''' Abstract Base class for model properties. A model is supposed to contain only properites and their changed notification.<br></br>
    ''' In simple words, this class should only altered to indicate that a property has been changed (raising <see cref="INotifyPropertyChanged.PropertyChanged" /> eg. the Notification Object).
    ''' Also it implements default edit behavior which indicates if the object is currently being edited, and to facilitate rollback of changes.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class SPEModelBase
        Inherits NotificationObject
        Implements IEditableObject

#Region "Fields"

        ''' <summary>
        ''' Fields declared in this class are excluded from RevertObject, so cancelling never
        ''' restores the edit flag or the backup itself.
        ''' </summary>
        Private mblnEditing As Boolean
        Private mobjObjectBackup As SPEModelBase

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets a value that indicates if object is being edited.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsEditing As Boolean
            Get
                ' False while OnBeginEdit runs, because the flag is set only after it returns.
                Return mblnEditing
            End Get
        End Property

        ''' <summary>
        ''' Gets a value that indicates if object properties should be automatically
        ''' reverted if <see cref="CancelEdit" /> is called.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property AutoRevertObjectProperties As Boolean
            Get
                ' Return False to keep all field values on CancelEdit and handle the revert in
                ' OnCancelEdit with the backup passed to it.
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Gets the cached object created while <see cref="BeginEdit" /> has been called.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property ObjectBackup As SPEModelBase
            Get
                ' Nothing outside an edit. During CancelEdit and EndEdit it is still set while the
                ' OnCancelEdit and OnEndEdit overrides run.
                Return mobjObjectBackup
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Sets the object in edit mode.
        ''' <see cref="OnBeginEdit" /> is called to inherited classes to handle their specific edit requirements.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub BeginEdit() Implements IEditableObject.BeginEdit
            ' Nested BeginEdit calls keep the first snapshot, so one CancelEdit returns to the
            ' state before the first call.
            If Not mblnEditing Then
                ' The snapshot is taken before OnBeginEdit, so changes made by the override are
                ' not part of it.
                mobjObjectBackup = Me.DeepCopy()
                OnBeginEdit()
                mblnEditing = True
            End If
        End Sub

        ''' <summary>
        ''' Cancels the edit operation performed between a <see cref="BeginEdit" /> and <see cref="CancelEdit" /> statement.
        ''' If <see cref="AutoRevertObjectProperties" /> is True <see cref="RevertObject" /> is called.<br></br>
        ''' <see cref="OnCancelEdit" /> is called to inheritors that should handle their own Cancel edit operation which is not only property related.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub CancelEdit() Implements IEditableObject.CancelEdit
            ' Without a prior BeginEdit, CancelEdit does nothing.
            If mblnEditing Then
                If AutoRevertObjectProperties Then
                    ' Fields are restored before OnCancelEdit runs, so the override sees the
                    ' reverted values and still gets the backup.
                    RevertObject()
                End If

                OnCancelEdit(mobjObjectBackup)
                mobjObjectBackup = Nothing
                mblnEditing = False
            End If
        End Sub

        ''' <summary>
        ''' Ends the edit operation and removes any cached objected.<br></br>
        ''' <see cref="OnEndEdit" /> is called to inherited classes to handle their specific end edit requirements.<br></br>
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub EndEdit() Implements IEditableObject.EndEdit
            ' Runs even when no edit is active. OnEndEdit then gets a Nothing ObjectBackup.
            mblnEditing = False
            OnEndEdit()
            mobjObjectBackup = Nothing
        End Sub

#Region "OnEdit... Operations"

        ''' <summary>
        ''' Overrides apply the BeginEdit operation that are not handled in this base class.<br></br>
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnBeginEdit()
            ' nothing to do
        End Sub

        ''' <summary>
        ''' Overrides apply the CancelEdit operation that are not handled in this base class.<br></br>
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnCancelEdit(pobjOriginalObject As SPEModelBase)
            ' nothing to do
        End Sub

        ''' <summary>
        ''' Overrides apply the EndEdit operation that are not handled in this base class.<br></br>
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnEndEdit()
            ' nothing to do
        End Sub

#End Region

        ''' <summary>
        ''' Reverts the members to the values prior <see cref="BeginEdit" /> is called.<br></br>
        ''' All properties and Fields which are not constants and base type.<br></br>
        ''' This function enumerates all fields and set the value of the caches object.<br></br>
        ''' Properties are ignored because the properties change call the seter which holds a fied for the
        ''' property. It is responsibility of inherited classes to revert those properties correctly.<br></br>
        ''' <see cref="RaisePropertyChanged()" /> is called to raise a change on all properties.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub RevertObject()
            ' This will return all fields of the derived class including the private fields of base classes
            For Each objField As FieldInfo In Me.GetType().GetAllFields(BindingFlags.NonPublic Or BindingFlags.DeclaredOnly _
                                                                            Or BindingFlags.Instance Or BindingFlags.Public)
                ' Fields of SPEModelBase and NotificationObject are skipped. This keeps the edit
                ' state and the backup intact, and keeps the PropertyChanged subscribers
                ' registered.
                If Not (objField.DeclaringType = GetType(SPEModelBase)) AndAlso
                   Not (objField.DeclaringType = GetType(NotificationObject)) Then
                    ' Ignore fileds of the base classes
                    Dim objBackupValue As Object = objField.GetValue(mobjObjectBackup)
                    ' Each field takes the value held by the backup. Reference-type fields end up
                    ' pointing to whatever objects the backup holds.
                    objField.SetValue(Me, objBackupValue)
                End If
            Next

            RaisePropertyChanged("")
        End Sub

#End Region
    End Class
End Namespace
