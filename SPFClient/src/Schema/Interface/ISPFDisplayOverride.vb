' Exposes the NameOverride property of the ISPFDisplayOverride scoped interface, reading and
' writing it by name through the property collection inherited from InterfaceBase.
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection

namespace Schema.Interface

''' <summary>
''' Display Item Override Scoped Interface
''' </summary>
''' <remarks></remarks>
Public Class ISPFDisplayOverride
    Inherits InterfaceBase

    Public Sub New(ByVal pobjParent As ClassBase)
        MyBase.New("ISPFDisplayOverride", pobjParent)
    End Sub
    ''' <summary>
    ''' Unlike ISPFEmailUser, this override registers no properties.
    ''' </summary>
    Protected Overrides Sub OnInitialiseProperties()

    End Sub
    ''' <summary>
    ''' NameOverride
    ''' </summary>
    ''' <value>The name override.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property NameOverride() As String
        Get
            ' The getter returns the display form of the value, while the setter stores the string
            ' as given.
            Return Properties("NameOverride").ToDisplayString
        End Get
        Set(ByVal value As String)
            Properties("NameOverride").SetValue(value)
        End Set
    End Property
End Class
end namespace
