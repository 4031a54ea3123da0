' Builds one CompareInterfacesResult for each Interface child element of a given node and offers
' lookup by position or by name.
Imports System.Xml

Namespace Schema.Model
Public Class CompareInterfacesResultCollection
    Inherits System.Collections.CollectionBase
    Implements SPF.SmartComponentModel.ISmartComponentCollection

#Region "New Functions and Subs"
    Private mobjParent As SPF.SmartComponentModel.ISmartComponent
    Public Sub New(ByVal pobjNode As XmlNode, ByVal pobjparent As SPF.SmartComponentModel.ISmartComponent, ByVal pobjspfsession As SPF.Client.Administration.SPFSession)
        mobjParent = pobjparent
        ' A Nothing node yields an empty collection, so an object without an Interfaces section
        ' still gets a usable collection.
        If Not pobjNode Is Nothing Then
            Dim objnodeEle As System.Xml.XmlElement
            Dim objNode As CompareInterfacesResult

            For Each objnodeEle In pobjNode.SelectNodes("Interface")
                ' Each result receives the session so it can build its own relationship results.
                objNode = New CompareInterfacesResult(objnodeEle, pobjspfsession)
                Me.InnerList.Add(objNode)
            Next
        End If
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
            ' Linear scan comparing each result's Name value as a string; the first match wins
            ' when names repeat, and no match returns Nothing.
            For Each oResult As SPF.SmartComponentModel.ISmartComponent In Me.InnerList
                If oResult.Name.Value.ToString = name Then
                    Return oResult
                End If
            Next
            Return Nothing
        End Get
    End Property

#End Region

End Class
End Namespace
