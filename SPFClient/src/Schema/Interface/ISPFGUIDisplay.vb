Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Classes
Imports SPF.Client.Schema.Constants

Namespace Schema.Interface
    ''' <summary>
    ''' Interface exposing SPFGUIDisplayAs. It registers no properties itself, so the property must
    ''' already be present on the object.
    ''' </summary>
    Public Class ISPFGUIDisplay
        Inherits InterfaceBase

        ''' <summary>
        ''' Creates a new ISPFGUIDisplay interface.
        ''' </summary>        
        ''' <remarks>This interface is used to undertake driving activities within the core states of the client.</remarks>
        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFGUIDisplay", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

        ''' <summary>
        ''' Gets or sets the name of the object.
        ''' </summary>
        Public Property SPFGUIDisplayAs() As String
            Get
                ' The getter returns the display string form of the property, while the setter
                ' stores the value through SetValue.
                Return Properties("SPFGUIDisplayAs").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("SPFGUIDisplayAs").SetValue(value)
            End Set
        End Property

    End Class
End Namespace
