Namespace SPF.SmartComponentModel

''' <summary>
''' Event args when exceptions must be reported.
''' </summary>
Public Class ExceptionEventArgs : Inherits EventArgs

	Private mobjException As Exception

	''' <summary>
	''' Stored as given; Nothing is accepted and returned unchanged.
	''' </summary>
	Public Sub New(ByVal pobjException As Exception)
		mobjException = pobjException
	End Sub

	Public ReadOnly Property Exception As Exception
		Get
			Return mobjException
		End Get
	End Property

End Class
End Namespace
