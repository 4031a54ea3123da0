' Wraps one interface element of a comparison result as a smart component for display. The
' constructor splits the element into three parts. Attributes are read from the element itself,
' properties come from its Properties child and are served as Children, and relationships come
' from its Rels child. Name and DisplayName both resolve the Name attribute, while the icon is a
' fixed value.
Imports System.Xml

Namespace Schema.Model
Public Class CompareInterfacesResult
    Implements SPF.SmartComponentModel.ISmartComponent, ICompareResult

#Region "Private Fields"
    Private mobjAttrs As CompareResultAttributeCollection
    Private mobjProperties As ComparePropertiesResultCollection
    Private melemXml As XmlElement
    Private mobjRels As CompareObjectsResultCollection

#End Region

    Public Event AttributeBackColorChanged(ByVal pattr As SPF.SmartComponentModel.ISmartAttribute) Implements SPF.SmartComponentModel.ISmartComponent.AttributeBackColorChanged
    Public Event AttributeReadOnlyChanged(ByVal pattr As SPF.SmartComponentModel.ISmartAttribute) Implements SPF.SmartComponentModel.ISmartComponent.AttributeReadOnlyChanged
    Public Event AttributeValueChanged(ByVal pattr As SPF.SmartComponentModel.ISmartAttribute) Implements SPF.SmartComponentModel.ISmartComponent.AttributeValueChanged

    Public Sub New(ByVal pelemXml As XmlElement, ByVal pobjspfsession As SPF.Client.Administration.SPFSession)
        melemXml = pelemXml
        mobjAttrs = New CompareResultAttributeCollection(Me, pelemXml)
        ' A missing Properties child is tolerated because the collection treats Nothing as empty.
        mobjProperties = New ComparePropertiesResultCollection(pelemXml.SelectSingleNode("Properties"), Me)
        ' Unlike Properties, a Rels child is required: SelectSingleNode returning Nothing would
        ' fail on ChildNodes.
        mobjRels = New CompareObjectsResultCollection(pelemXml.SelectSingleNode("Rels").ChildNodes, pobjspfsession)
    End Sub


    Public ReadOnly Property Type() As SPF.SmartComponentModel.ISmartAttribute Implements SPF.SmartComponentModel.ISmartComponent.Type
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Attributes() As SPF.SmartComponentModel.ISmartAttributeCollection Implements SPF.SmartComponentModel.ISmartComponent.Attributes
        Get
            Return mobjAttrs
        End Get
    End Property

    Public ReadOnly Property Children() As SPF.SmartComponentModel.ISmartComponentCollection Implements SPF.SmartComponentModel.ISmartComponent.Children
        Get
            Return mobjProperties
        End Get
    End Property

    Public ReadOnly Property Description() As SPF.SmartComponentModel.ISmartAttribute Implements SPF.SmartComponentModel.ISmartComponent.Description
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DisplayName() As SPF.SmartComponentModel.ISmartAttribute Implements SPF.SmartComponentModel.ISmartComponent.DisplayName
        Get
            ' Shares the Name attribute lookup with Name, so both report the same value.
            Return mobjAttrs.Item("Name")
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
            ' Builds a new attribute on every call with the constant icon value interface and this
            ' result as its owner.
            Return New CompareResultAttribute("Icon", "interface", Me)
        End Get
    End Property

    Public ReadOnly Property Name() As SPF.SmartComponentModel.ISmartAttribute Implements SPF.SmartComponentModel.ISmartComponent.Name
        Get
            Return Me.mobjAttrs.Item("Name")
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

    ''' <summary>
    ''' Exposed separately because Children carries the properties, not the relationships.
    ''' </summary>
    Public ReadOnly Property RelCompareResults() As CompareObjectsResultCollection
        Get
            Return mobjRels
        End Get
    End Property

    ''' <summary>
    ''' A shallow clone: the element and its XML attributes are copied but no child nodes, so
    ''' Properties and Rels content is left out.
    ''' </summary>
    Public Function GetNode() As System.Xml.XmlNode Implements ICompareResult.GetNode
        Return melemXml.CloneNode(False)
    End Function

End Class
End Namespace
