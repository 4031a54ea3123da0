' Pairs an object with a configuration; both are fixed at construction and exposed read-only.
Option Strict On
Option Explicit On

Namespace BaseObjectModel
    Public Class SPFDragDropItem

		Private mobjBaseObj As Schema.Interface.IObject
		Private mobjQueryConfig As Configuration.SPFConfiguration

		Public Sub New(ByVal pobjBaseObj As Schema.Interface.IObject, ByVal pobjqueryconfig As Configuration.SPFConfiguration)
			mobjBaseObj = pobjBaseObj
			mobjQueryConfig = pobjqueryconfig
		End Sub

		Public ReadOnly Property BaseObject() As Schema.Interface.IObject
			Get
				' Both branches return the stored object, so a Nothing passed to the constructor
				' comes back as Nothing.
				If Not mobjBaseObj Is Nothing Then
					Return mobjBaseObj
				Else
					Return Nothing
				End If
			End Get
		End Property

		Public ReadOnly Property QueryConfig() As Configuration.SPFConfiguration
			Get
				Return mobjQueryConfig
			End Get
		End Property
		
	End Class
End Namespace
