' Wraps the ISPFDocumentMaster interface, mapping its state, status and message properties onto
' named schema properties and navigating relationships from this master to its revisions.
' GetDocumentRevision is built on GetDocumentRevisions, so an override of the latter also changes
' which revision the former returns.
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model

Namespace Schema.Interface

    Public Class ISPFDocumentMaster

        Inherits InterfaceBase

        Protected Overrides Sub OnInitialiseProperties()
        End Sub

        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFDocumentMaster", pobjParent)
        End Sub

        Public Property SPFDocState() As String
            Get
                Return Me.GetPropertyDisplayString("SPFDocState")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("SPFDocState").SetValue(Value)
            End Set
        End Property

        Public Property DynStatus() As Boolean
            Get
                Return Me.Properties.Item("DynStatus").ToBoolean
            End Get
            Set(ByVal Value As Boolean)
                Me.Properties.Item("DynStatus").SetValue(Value)
            End Set
        End Property

        Public Property DynMessage() As String
            Get
                Return Me.GetPropertyStringOrBlank("DynMessage")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("DynMessage").SetValue(Value)
            End Set
        End Property

        Public Overridable Function GetDocumentRevisions() As IObjectDictionary

            Dim objDict As IRelDictionary

            ' The master is End1 of the revision relationship, so revisions are gathered from the
            ' End2s. SPFDocumentRevisions is tried first, and EDG_AllRevisions is queried only
            ' when that lookup returns zero relationships.
            objDict = Me.IObject.GetEnd1Relationships.GetRels("SPFDocumentRevisions", ExpandRelationSource.Client)
            If objDict.Count = 0 Then
                objDict = Me.IObject.GetEnd1Relationships.GetRels("EDG_AllRevisions", ExpandRelationSource.Client)
            End If
            Return objDict.GetEnd2s
        End Function

        Public Overridable Function GetDocumentRevision() As ISPFDocumentRevision
            Dim objDocRevDict As IObjectDictionary = GetDocumentRevisions()

            ' Returns the first collected entry as its ISPFDocumentRevision interface, or Nothing
            ' when neither relationship yields a revision.
            If objDocRevDict.Count > 0 Then
                Return objDocRevDict.Item(0).Interfaces.Item("ISPFDocumentRevision")
            Else
                Return Nothing
            End If
        End Function
    End Class
End Namespace
