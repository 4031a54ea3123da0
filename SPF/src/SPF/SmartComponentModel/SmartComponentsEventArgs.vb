Namespace SPF.SmartComponentModel

''' <summary>
''' General event args for a collection of smart components.
''' </summary>
Public Class SmartComponentsEventArgs : Inherits EventArgs

	Private mobjSmartComponents As ISmartComponentCollection

	''' <summary>
	''' Stored as given. It may be Nothing, as the derived required-args class passes Nothing.
	''' </summary>
	Public Sub New(ByVal pobjSmartComponents As ISmartComponentCollection)
		mobjSmartComponents = pobjSmartComponents
	End Sub

	Public ReadOnly Property SmartComponents As ISmartComponentCollection
		Get
			Return mobjSmartComponents
		End Get
	End Property

End Class

End Namespace
