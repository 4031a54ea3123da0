' Turns a list of object elements into CompareObjectsResult instances, looks them up by position
' or name, and can rebuild an Objects XML element from them.
Imports System.Xml

Namespace Schema.Model
Public Class CompareObjectsResultCollection
    Inherits System.Collections.CollectionBase
    Implements SPF.SmartComponentModel.ISmartComponentCollection

#Region "New Functions and Subs"
    Public Sub New(ByVal pobjNodes As XmlNodeList, ByVal pobjSession As SPF.Client.Administration.SPFSession)

        Dim objnodeEle As System.Xml.XmlElement
        Dim objNode As CompareObjectsResult

        ' Every node in the list must be an element, since the loop variable is typed XmlElement;
        ' each new result recursively builds its own sub-objects.
        For Each objnodeEle In pobjNodes
            objNode = New CompareObjectsResult(objnodeEle, pobjSession)
            Me.InnerList.Add(objNode)
        Next

    End Sub

#End Region

#Region "Private Functions and Methods"

    Public ReadOnly Property Item(ByVal index As Integer) As SPF.SmartComponentModel.ISmartComponent Implements SPF.SmartComponentModel.ISmartComponentCollection.Item
        Get
            Return CType(Me.InnerList(index), SPF.SmartComponentModel.ISmartComponent)
        End Get
    End Property

    Public ReadOnly Property Item(ByVal name As String) As SPF.SmartComponentModel.ISmartComponent Implements SPF.SmartComponentModel.ISmartComponentCollection.Item
        Get
            For Each oResult As SPF.SmartComponentModel.ISmartComponent In Me.InnerList
                If oResult.Name.Value.ToString = name Then
                    Return oResult
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Function GetNode() As System.Xml.XmlNode

        Dim objDoc As New XmlDocument
        Dim objEleResults As XmlElement = objDoc.CreateElement("Objects")

        ' Each child comes from the result's GetNode, which strips Interfaces, Rels and Objects
        ' from that result's element, so the output lists only these top-level objects; the
        ' returned element belongs to a new document but is not attached to it.
        For Each objResult As CompareObjectsResult In Me
            objEleResults.AppendChild(objDoc.ImportNode(objResult.GetNode, True))
        Next

        Return objEleResults

    End Function

#End Region

End Class
End Namespace
