' Creates a class instance for a session and stamps the given class definition UID on its IObject
' interface during construction.
Imports SPF.Client.Schema.Interface

Namespace Schema.Model
Public Class ClassDefault
    Inherits ClassBase

#Region "New Functions and Subs"

    Protected Friend Sub New(ByVal pobjSPFSession As SPF.Client.Administration.SPFSession, ByVal pstrClassDefinitionUID As String)
        MyBase.New(pobjSPFSession)
        Me.IObject.ClassDefinitionUID = pstrClassDefinitionUID
    End Sub


#End Region

End Class
End Namespace
