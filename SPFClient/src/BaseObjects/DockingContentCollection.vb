' Typed list of DockingContent built from an XML node list. The two-argument constructor turns
' each node, in document order, into one item, while the one-argument constructor leaves the list
' empty.
Namespace BaseObjects

    Public Class DockingContentCollection
        Inherits CollectionBase

#Region " Constructors "

        Public Sub New(ByRef pobjParentObject As DockingConfig)
        End Sub
        Public Sub New(ByRef pobjParentObject As DockingConfig, ByRef pnodXMLNodes As Xml.XmlNodeList)
            PopulateFromXml(pnodXMLNodes)
        End Sub
#End Region

#Region " Populate From XML "
        Private Sub PopulateFromXml(ByRef pnodXMLNodes As Xml.XmlNodeList)
            Dim objContent As DockingContent
            Dim nodXMLNode As Xml.XmlNode
            Dim nodDockingContent As Xml.XmlElement
            For Each nodXMLNode In pnodXMLNodes
                ' Each node must be an element; CType raises InvalidCastException otherwise.
                nodDockingContent = CType(nodXMLNode, Xml.XmlElement)
                objContent = New DockingContent(nodDockingContent)
                Me.List.Add(objContent)
            Next
        End Sub
#End Region

    End Class
End Namespace
