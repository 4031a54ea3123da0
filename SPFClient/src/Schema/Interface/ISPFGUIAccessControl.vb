' Registers the ISPFGUIAccessControl interface name with its parent class and defines no
' properties or members beyond what InterfaceBase provides.
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Classes
Imports SPF.Client.Schema.Constants

Namespace Schema.Interface
    Public Class ISPFGUIAccessControl
        Inherits InterfaceBase
        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFGUIAccessControl", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()
        End Sub
    End Class
End Namespace
