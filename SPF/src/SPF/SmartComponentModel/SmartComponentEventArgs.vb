Namespace SPF.SmartComponentModel

''' <summary>
''' General event args for a single smart component.
''' </summary>
Public Class SmartComponentEventArgs : Inherits EventArgs

	Private mobjSmartComponent As ISmartComponent

	''' <summary>
	''' Stored as given; Nothing is accepted and returned unchanged.
	''' </summary>
	Public Sub New(ByVal pobjSmartComponent As ISmartComponent)
		mobjSmartComponent = pobjSmartComponent
	End Sub

	Public ReadOnly Property SmartComponent As ISmartComponent
		Get
			Return mobjSmartComponent
		End Get
	End Property

End Class

End Namespace
