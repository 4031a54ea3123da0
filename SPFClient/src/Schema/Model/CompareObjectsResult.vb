' Represents one object in a comparison result tree. The constructor instantiates the object from
' the element's first child through the session. It then builds the object's interface results,
' its attributes from the element and, recursively, its sub-objects from the Objects child, so the
' whole nested tree is built up front. Name, DisplayName, Description and Icon come from the
' instantiated IObject rather than from the XML attributes. GetNode strips the nested sections
' from the stored element before cloning it.
Imports System.Xml
Imports SPF.Client.Schema.Interface

Namespace Schema.Model
Public Class CompareObjectsResult
    Implements SPF.SmartComponentModel.ISmartComponent, ICompareResult

#Region "Private Fields"
    Private mobjIObject As IObject
    Private mobjInterfaces As CompareInterfacesResultCollection
    Private mobjAttrs As CompareResultAttributeCollection
    Private mobjSubObjects As CompareObjectsResultCollection
    Private mnodObjectElement As XmlElement
#End Region



#Region "New Functions and Subs"

    Public Sub New(ByVal pnodObjectElement As XmlElement, ByVal pobjSPFSession As SPF.Client.Administration.SPFSession)

        mnodObjectElement = pnodObjectElement

        ' The first child node must be an element describing the object; the session turns it into
        ' a live IObject.
        mobjIObject = pobjSPFSession.InstantiateObject(CType(pnodObjectElement.FirstChild, XmlElement))
        ' A missing Interfaces section is allowed; the interface results get the instantiated
        ' IObject as their parent.
        mobjInterfaces = New CompareInterfacesResultCollection(pnodObjectElement.SelectSingleNode("Interfaces"), mobjIObject, pobjSPFSession)
        mobjAttrs = New CompareResultAttributeCollection(Me, pnodObjectElement)
        ' The Objects child is required here, and each of its child nodes becomes a nested
        ' CompareObjectsResult, which recurses in the same way.
        mobjSubObjects = New CompareObjectsResultCollection(pnodObjectElement.SelectSingleNode("Objects").ChildNodes, pobjSPFSession)
    End Sub

    Public ReadOnly Property Type() As SPF.SmartComponentModel.ISmartAttribute Implements SPF.SmartComponentModel.ISmartComponent.Type
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "Public Functions and Methods"

    Public ReadOnly Property IObject() As IObject
        Get
            Return mobjIObject
        End Get
    End Property

    Public ReadOnly Property InterfaceCompareResults() As CompareInterfacesResultCollection
        Get
            Return mobjInterfaces
        End Get
    End Property

    Public ReadOnly Property SubObjects() As CompareObjectsResultCollection
        Get
            Return mobjSubObjects
        End Get
    End Property

#End Region

#Region "Private Functions and Methods"
    Public Event AttributeBackColorChanged(ByVal pattr As SPF.SmartComponentModel.ISmartAttribute) Implements SPF.SmartComponentModel.ISmartComponent.AttributeBackColorChanged
    Public Event AttributeReadOnlyChanged(ByVal pattr As SPF.SmartComponentModel.ISmartAttribute) Implements SPF.SmartComponentModel.ISmartComponent.AttributeReadOnlyChanged
    Public Event AttributeValueChanged(ByVal pattr As SPF.SmartComponentModel.ISmartAttribute) Implements SPF.SmartComponentModel.ISmartComponent.AttributeValueChanged

    Public ReadOnly Property Attributes() As SPF.SmartComponentModel.ISmartAttributeCollection Implements SPF.SmartComponentModel.ISmartComponent.Attributes
        Get
            Return mobjAttrs
        End Get
    End Property

    Public ReadOnly Property Children() As SPF.SmartComponentModel.ISmartComponentCollection Implements SPF.SmartComponentModel.ISmartComponent.Children
        Get
            ' Returns a new ObjectDictionary for the object's session on each call; SubObjects,
            ' not this property, holds the nested comparison results.
            Return New SPF.Client.Schema.Collection.ObjectDictionary(Me.IObject.SPFSession)
        End Get
    End Property

    Public ReadOnly Property Description() As SPF.SmartComponentModel.ISmartAttribute Implements SPF.SmartComponentModel.ISmartComponent.Description
        Get
            ' Each access builds a new attribute from the IObject's current Description, so the
            ' value follows later changes to the object.
            Return New SPF.SmartComponents.SmartAttributeBase("Description", "Description", Me.IObject.Description)
        End Get
    End Property

    Public ReadOnly Property DisplayName() As SPF.SmartComponentModel.ISmartAttribute Implements SPF.SmartComponentModel.ISmartComponent.DisplayName
        Get
            Return New SPF.SmartComponents.SmartAttributeBase("Name", "Name", Me.IObject.Name)
        End Get
    End Property

    Public Function GetRelatedSmartComponents(ByVal pstrEdgeDefUID As String) As SPF.SmartComponentModel.ISmartComponentCollection Implements SPF.SmartComponentModel.ISmartComponent.GetRelatedSmartComponents
        Return Nothing
    End Function

    Public Function GetRelatedSmartComponents(ByVal pstrEdgeDefUID As String, ByVal pblnCacheOnly As Boolean) As SPF.SmartComponentModel.ISmartComponentCollection Implements SPF.SmartComponentModel.ISmartComponent.GetRelatedSmartComponents
        Throw New NotImplementedException
    End Function

    Public ReadOnly Property Icon() As SPF.SmartComponentModel.ISmartAttribute Implements SPF.SmartComponentModel.ISmartComponent.Icon
        Get
            Return New SPF.SmartComponents.SmartAttributeBase("IconName", "IconName", Me.IObject.IconName)
        End Get
    End Property

    Public ReadOnly Property Name() As SPF.SmartComponentModel.ISmartAttribute Implements SPF.SmartComponentModel.ISmartComponent.Name
        Get
            Return New SPF.SmartComponents.SmartAttributeBase("Name", "Name", Me.IObject.Name)
        End Get
    End Property

    Public ReadOnly Property SupportsAttributes() As Boolean Implements SPF.SmartComponentModel.ISmartComponent.SupportsAttributes
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsChildren() As Boolean Implements SPF.SmartComponentModel.ISmartComponent.SupportsChildren
        Get
            Return True
        End Get
    End Property

    Public Function GetNode() As System.Xml.XmlNode Implements ICompareResult.GetNode

        ' Removes the Interfaces, Rels and Objects children from the stored element itself, not
        ' from a copy. The change is permanent, repeated calls find nothing more to remove, and
        ' only the first child of each name is removed. Results already built from those children
        ' stay in their collections.
        Dim nodTemp As XmlNode = mnodObjectElement.SelectSingleNode("Interfaces")
        If Not nodTemp Is Nothing Then
            mnodObjectElement.RemoveChild(nodTemp)
        End If

        nodTemp = mnodObjectElement.SelectSingleNode("Rels")
        If Not nodTemp Is Nothing Then
            mnodObjectElement.RemoveChild(nodTemp)
        End If

        nodTemp = mnodObjectElement.SelectSingleNode("Objects")
        If Not nodTemp Is Nothing Then
            mnodObjectElement.RemoveChild(nodTemp)
        End If


        ' The deep clone keeps the element's attributes and its remaining children.
        Return mnodObjectElement.CloneNode(True)
    End Function


#End Region

End Class
End Namespace
