' Collects SPFDragDropItem objects in a list; GetSingleClassType reports the runtime type of the
' first item, or Nothing when the collection is empty.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections

Namespace BaseObjectModel
    
	Public Class SPFDragDropItemCollection
		Inherits CollectionBase

		Public Sub New()
		End Sub

		Public Sub Add(ByVal pobjSPFDDItem As SPFDragDropItem)
			MyBase.List.Add(pobjSPFDDItem)
		End Sub

		Public ReadOnly Property GetSingleClassType() As Type
			Get
				If MyBase.List.Count > 0 Then
					Return MyBase.List(0).GetType
				Else
					Return Nothing
				End If
			End Get
		End Property

	End Class
End Namespace
