' Base for schema class instances: holds the session passed at construction and lazily creates
' both the interface dictionary, owned by this instance, and the IObject interface taken from it.
Imports SPF.Client.Schema.Model

Namespace Schema.Model
Public MustInherit Class ClassBase

    Private mobjSPFSession As SPF.Client.Administration.SPFSession
    Private mobjInterfaces As InterfaceDictionary

#Region "New Functions and Subs"

    Protected Friend Sub New(ByVal pobjSPFSession As SPF.Client.Administration.SPFSession)
        '! Note :- NEVER call new directly
        mobjSPFSession = pobjSPFSession
    End Sub

    Public ReadOnly Property SPFSession() As SPF.Client.Administration.SPFSession
        Get
            Return mobjSPFSession
        End Get
    End Property

    Public ReadOnly Property Interfaces() As InterfaceDictionary
        Get
            If mobjInterfaces Is Nothing Then mobjInterfaces = New InterfaceDictionary(Me)
            Return mobjInterfaces
        End Get
    End Property

    Private mobjIObject As SPF.Client.Schema.Interface.IObject = Nothing
    Public ReadOnly Property IObject() As SPF.Client.Schema.Interface.IObject
        Get
            ' The IObject entry is fetched from Interfaces once and cached, so a later replacement
            ' of that dictionary entry is not reflected here.
            If mobjIObject Is Nothing Then
                mobjIObject = CType(Me.Interfaces("IObject"), SPF.Client.Schema.Interface.IObject)
            End If
            Return mobjIObject
        End Get
    End Property

#End Region

End Class
End Namespace
