' Binds the ISPFReferenceControl interface name to its parent class, with no properties of its
' own.
Imports SPF.Client.Schema.Model
Namespace Schema.Interface

    Public Class ISPFReferenceControl
        Inherits InterfaceBase

        Public Sub New(pobjParent As ClassBase)
            MyBase.New("ISPFReferenceControl", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

    End Class
End Namespace
