Imports SPF.Client.Schema.Model
Imports SPF.Client.Administration

Namespace Schema.Interface
	''' <summary>
	''' default interface - do nothing
	''' </summary>
	Public Class InterfaceDefault
		Inherits InterfaceBase

		''' <summary>
		''' OnInitialiseProperties registers nothing, so this interface adds no properties beyond
		''' those of InterfaceBase.
		''' </summary>
		Public Sub New(ByVal pstrInterfaceDefinitionUID As String, ByVal pobjParent As ClassBase)
			MyBase.New(pstrInterfaceDefinitionUID, pobjParent)
		End Sub

		''' <summary>
		''' register interface Default properties here
		''' </summary>
		Protected Overrides Sub OnInitialiseProperties()
		End Sub

	End Class
End Namespace
