Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Classes
Imports SPF.Client.Schema.Constants

Namespace Schema.Interface
    ''' <summary>
    ''' Interface over a menu item object, giving icon, separator, sequence, disabled flag and the
    ''' method it runs.
    ''' </summary>
    Public Class ISPFMenuItem
        Inherits InterfaceBase

        ''' <summary>
        ''' Creates a new ISPFMenuItem interface.
        ''' </summary>        
        ''' <remarks>This interface is used to undertake driving activities within the core states of the client.</remarks>
        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFMenuItem", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

#Region "Properties"

        ''' <summary>Gets or sets the SPF Icon of the object.</summary>
        Public Property Icon() As String
            Get
                ' Icon is read through GetPropertyDisplayString; the other getters index
                ' Properties directly.
                Return GetPropertyDisplayString("SPFIcon")
            End Get
            Set(ByVal value As String)
                Properties("SPFIcon").SetValue(value)
            End Set
        End Property

        ''' <summary>Gets or sets the Seperator needed on the object.</summary>
        Public Property SeperatorRequired() As Boolean
            Get
                Return Properties("SPFSeparatorRequired").ToBoolean
            End Get
            Set(ByVal value As Boolean)
                Properties("SPFSeparatorRequired").SetValue(value)
            End Set
        End Property

        ''' <summary>Gets or sets the SPFMenuItemSequence of the menu item</summary>
        Public Property SequenceNumber() As Integer
            Get
                Return Properties("SPFMenuItemSequence").ToInteger
            End Get
            Set(ByVal value As Integer)
                Properties("SPFMenuItemSequence").SetValue(value)
            End Set
        End Property

        ''' <summary>Gets or sets if menu item is disabled or not</summary>
        Public Property Disabled() As Boolean
            Get
                Return Properties("SPFDisabled").ToBoolean
            End Get
            Set(ByVal value As Boolean)
                Properties("SPFDisabled").SetValue(value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Retrieve SPFGUIAccessControlMethod Method
        ''' </summary>
        ''' <remarks></remarks>
        Public Function GetMethod() As ISPFMethod
            ' Only relationships already on the client are searched; nothing is expanded from the
            ' server.
            Dim lclsRel As IRel = Me.IObject.GetEnd1Relationships.GetRel("SPFGUIAccessControlMethod", ExpandRelationSource.Client)

            If Not lclsRel Is Nothing Then
                Return lclsRel.GetEnd2.Interfaces("ISPFMethod")
            End If
            ' Nothing is returned when the item has no SPFGUIAccessControlMethod relationship.
            Return Nothing
        End Function

    End Class
End Namespace
