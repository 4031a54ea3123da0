Namespace SPF.SmartComponentModel

''' <summary>
''' General event args for a single smart attribute.
''' </summary>
Public Class SmartAttributeEventArgs : Inherits EventArgs

	Private mobjSmartAttribute As ISmartAttribute

	''' <summary>
	''' Stored as given; Nothing is accepted and returned unchanged.
	''' </summary>
	Public Sub New(ByVal pobjSmartAttribute As ISmartAttribute)
		mobjSmartAttribute = pobjSmartAttribute
	End Sub

	Public ReadOnly Property SmartAttribute As ISmartAttribute
		Get
			Return mobjSmartAttribute
		End Get
	End Property

End Class

End Namespace
