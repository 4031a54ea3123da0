' Passes Nothing to the base, so SmartComponents is always Nothing here, and handlers receive a
' plain ICollection through Collection instead.
Namespace SPF.SmartComponentModel

''' <summary>
''' Event args for SmartComponentsRequired event.
''' </summary>
Public Class SmartComponentsRequiredEventArgs : Inherits SmartComponentsEventArgs

	Private mobjCollection As ICollection

	Public Sub New(ByVal pobjCollection As ICollection)
		MyBase.New(Nothing)

		mobjCollection = pobjCollection
	End Sub

	Public ReadOnly Property Collection As ICollection
		Get
			Return mobjCollection
		End Get
	End Property

End Class

End Namespace
