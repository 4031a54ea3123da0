' Wraps a user's email settings as typed accessors over the inherited property collection.
' OnInitialiseProperties registers four property names, each with a scoped-by type. Three of them
' get a matching property here that reads and writes through Properties under the same name.
' SPFEmailAddress is registered but has no accessor in this class.
Imports SPF.Client.Schema.Model
namespace Schema.Interface

''' <summary>
''' Email User Scoped Interface
''' </summary>
''' <remarks></remarks>
Public Class ISPFEmailUser
    Inherits InterfaceBase


    Public Sub New(ByVal pobjParent As ClassBase)
        MyBase.New("ISPFEmailUser", pobjParent)
    End Sub
    Protected Overrides Sub OnInitialiseProperties()
        ' The names registered here must match the strings the accessors below use, because
        ' Properties is looked up by name.
        Properties.Add("SPFEmailConfigGroupInd", ScopedByTypes.Boolean)
        Properties.Add("SPFUsersEmailDigestDuration", ScopedByTypes.Integer)
        Properties.Add("SPFEmailAddress", ScopedByTypes.String)
        Properties.Add("SPFUsersEmailFormat", ScopedByTypes.Enum)
    End Sub

    ''' <summary>
    ''' Gets or sets the SPF users email format.
    ''' </summary>
    ''' <value>The SPF users email format.</value>
    Public Property SPFUsersEmailFormat() As String
        Get
            ' The property is registered as Enum, so reads return its display string, while writes
            ' take a plain string.
            Return Properties("SPFUsersEmailFormat").ToDisplayString
        End Get
        Set(ByVal value As String)
            Properties("SPFUsersEmailFormat").SetValue(value)
        End Set
    End Property

    Public Property SPFEmailConfigGroupInd() As Boolean
        Get
            Return Properties("SPFEmailConfigGroupInd").ToBoolean
        End Get
        Set(ByVal value As Boolean)
            Properties("SPFEmailConfigGroupInd").SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' This property is read with ToInteger, to match its Integer registration above.
    ''' </summary>
    Public Property SPFUsersEmailDigestDuration() As Integer
        Get
            Return Properties("SPFUsersEmailDigestDuration").ToInteger
        End Get
        Set(ByVal value As Integer)
            Properties("SPFUsersEmailDigestDuration").SetValue(value)
        End Set
    End Property

End Class
end namespace
