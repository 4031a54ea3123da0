Namespace SPF.SmartComponentModel

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Represents a semantic object.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Interface ISmartComponent

#Region " Events "

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Notifies you when an Attribute's value changes.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        Event AttributeValueChanged(ByVal value As ISmartAttribute)

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Notifies you when an Attribute's BackColor changes.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        Event AttributeBackColorChanged(ByVal value As ISmartAttribute)

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Notifies you when an Attribute's ReadOnly state changes.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        Event AttributeReadOnlyChanged(ByVal value As ISmartAttribute)

#End Region

#Region " Properties "

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The component's Type.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property Type() As ISmartAttribute

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The component's Name.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property Name() As ISmartAttribute

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The component's DisplayName.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property DisplayName() As ISmartAttribute

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The component's Description.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property Description() As ISmartAttribute

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The component's Icon.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property Icon() As ISmartAttribute

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates whether the component supports attributes.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property SupportsAttributes() As Boolean

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates whether the component supports children.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property SupportsChildren() As Boolean

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The component's Attributes.
        ''' </summary>
        ''' <remarks>
        ''' If the component does not support Attributes, then this property will
        ''' always return null.
        ''' </remarks>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property Attributes() As ISmartAttributeCollection

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' The component's Children.
        ''' </summary>
        ''' <remarks>
        ''' If the component does not support children, then this property will always
        ''' return null.
        ''' </remarks>
        ''' --------------------------------------------------------------------------------
        ReadOnly Property Children() As ISmartComponentCollection

#End Region

#Region " Functions "

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Retrieves component's related components.
        ''' </summary>
        ''' --------------------------------------------------------------------------------
        Function GetRelatedSmartComponents(ByVal pstrEdgeDefUID As String) As ISmartComponentCollection

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Retrieves component's related components.
        ''' </summary>
        ''' <remarks>
        ''' This result could be retrieved from cache, if found in cache for the specified
        ''' edge definition.  If the specified edge definition has not yet been retrieved
        ''' for the component, it will be retrieved regardless of the state of pblnCacheOnly.
        ''' </remarks>
        ''' --------------------------------------------------------------------------------
        Function GetRelatedSmartComponents(ByVal pstrEdgeDefUID As String, ByVal pblnCacheOnly As Boolean) As ISmartComponentCollection

#End Region

    End Interface

End Namespace
