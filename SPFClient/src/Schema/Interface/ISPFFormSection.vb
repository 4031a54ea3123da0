' Registers the ISPFFormSection interface name with its parent class, defines no properties of its
' own, and exposes the IRel interface of the same underlying object.
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Classes
Imports SPF.Client.Schema.Constants

Namespace Schema.Interface
    Public Class ISPFFormSection
        Inherits InterfaceBase
        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFFormSection", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

        Public ReadOnly Property IRel() As IRel
            Get
                ' Looked up afresh on each read, not cached.
                Return Me.IObject.Interfaces("IRel")
            End Get
        End Property
    End Class
End Namespace
