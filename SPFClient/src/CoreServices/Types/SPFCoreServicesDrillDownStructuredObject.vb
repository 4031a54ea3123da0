' Describes one node of a drill-down result tree, in one of two forms. The five-argument
' constructor makes a grouping node with IsGrouping True and an empty Children list, leaving
' DomainUID unset. The two-argument constructor makes an object node with only OBID and DomainUID,
' IsGrouping False, and Children left Nothing. HasExpanded is never set here, so it starts False.
Namespace CoreServices.Types
    Public Class SPFCoreServicesDrillDownStructuredObject
        Property DisplayName As String
        Property Name As String
        Property ClassDefinition As String
        Property OBID As String
        Property DomainUID As String
        ''' <summary>
        ''' For object nodes this is Nothing unless a caller assigns it, so check for Nothing before
        ''' adding children.
        ''' </summary>
        Property Children As List(Of SPFCoreServicesDrillDownStructuredObject)
        Property IsGrouping As Boolean
        Property HasExpanded As Boolean
        Property HonourQueryLimit As Boolean

        Public Sub New(ByVal pstrDisplayName As String, pstrName As String, pstrClassDefinition As String, pstrOBID As String, ByVal pblnHonourQueryLimit As Boolean)
            DisplayName = pstrDisplayName
            Name = pstrName
            ClassDefinition = pstrClassDefinition
            HonourQueryLimit = pblnHonourQueryLimit
            OBID = pstrOBID
            IsGrouping = True
            Children = New List(Of SPFCoreServicesDrillDownStructuredObject)
        End Sub

        Public Sub New(ByVal pstrOBID As String, pstrDomainUID As String)
            DomainUID = pstrDomainUID
            OBID = pstrOBID
            IsGrouping = False
        End Sub

    End Class
End Namespace
