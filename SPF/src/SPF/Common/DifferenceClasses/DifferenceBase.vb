Imports SPF.SmartComponentModel
Imports SPF.SmartComponents

Namespace SPF.Common.DifferenceClasses

    ''' <summary>
    ''' Base of the object, interface and property differences: a smart component whose state,
    ''' definition UID and values are kept as attributes.
    ''' </summary>
    Public MustInherit Class DifferenceBase
        Implements ISmartComponent

        ''' <summary>
        ''' Me is passed as the parent. Every typed property and every ISmartComponent member reads
        ''' this one collection.
        ''' </summary>
        Private ReadOnly mobjAttributes As New DifferenceAttributeCollection(Me)

        Public Event AttributeValueChanged(value As ISmartAttribute) Implements ISmartComponent.AttributeValueChanged
        Public Event AttributeBackColorChanged(value As ISmartAttribute) Implements ISmartComponent.AttributeBackColorChanged
        Public Event AttributeReadOnlyChanged(value As ISmartAttribute) Implements ISmartComponent.AttributeReadOnlyChanged

        ''' <summary>
        ''' The attribute is created by the setter, so the subclass constructors set State before
        ''' anything reads it.
        ''' </summary>
        Public Property State As DifferenceState
            Get
                Return mobjAttributes("State").Value
            End Get
            Set(value As DifferenceState)
                ' SetAttribute adds the attribute on the first write and reuses it after that.
                mobjAttributes.SetAttribute("State").Value = value
            End Set
        End Property

        ''' <summary>
        ''' The UID is stored under "Name", so it is also what ISmartComponent.Name and DisplayName
        ''' return.
        ''' </summary>
        Public Property DefUID As String
            Get
                Return mobjAttributes("Name").Value
            End Get
            Set(value As String)
                mobjAttributes.SetAttribute("Name").Value = value
            End Set
        End Property

        Public ReadOnly Property Attributes As DifferenceAttributeCollection
            Get
                Return mobjAttributes
            End Get
        End Property

        Public MustOverride ReadOnly Property Children As ISmartComponentCollection Implements ISmartComponent.Children
        Public MustOverride ReadOnly Property SupportsChildren As Boolean Implements ISmartComponent.SupportsChildren

        ''' <summary>
        ''' These private members implement ISmartComponent, so the interface members are reachable
        ''' only through that interface and expose the same attributes.
        ''' </summary>
        Private ReadOnly Property SmartAttributes As ISmartAttributeCollection Implements ISmartComponent.Attributes
            Get
                Return mobjAttributes
            End Get
        End Property

        Private ReadOnly Property SupportsAttributes As Boolean Implements ISmartComponent.SupportsAttributes
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The component's Type maps to the State attribute, so the difference state is what
        ''' appears as its type.
        ''' </summary>
        Private ReadOnly Property Type As ISmartAttribute Implements ISmartComponent.Type
            Get
                Return mobjAttributes("State")
            End Get
        End Property

        Private ReadOnly Property Name As ISmartAttribute Implements ISmartComponent.Name, ISmartComponent.DisplayName
            Get
                Return mobjAttributes("Name")
            End Get
        End Property

        ''' <summary>
        ''' The constructors shown add no Description attribute, so this gives whatever the indexer
        ''' returns for a missing name until a caller adds one.
        ''' </summary>
        Private ReadOnly Property Description As ISmartAttribute Implements ISmartComponent.Description
            Get
                Return mobjAttributes("Description")
            End Get
        End Property

        Private ReadOnly Property Icon As ISmartAttribute Implements ISmartComponent.Icon
            Get
                Return mobjAttributes("Icon")
            End Get
        End Property

        ''' <summary>
        ''' The edge definition UID is ignored, and every edge gives the same children.
        ''' </summary>
        Public Function GetRelatedSmartComponents(pstrEdgeDefUID As String) As ISmartComponentCollection Implements ISmartComponent.GetRelatedSmartComponents
            Return Children
        End Function

        ''' <summary>
        ''' The cache-only flag is ignored too.
        ''' </summary>
        Public Function GetRelatedSmartComponents(pstrEdgeDefUID As String, pblnCacheOnly As Boolean) As ISmartComponentCollection Implements ISmartComponent.GetRelatedSmartComponents
            Return Children
        End Function
    End Class

    ''' <summary>
    ''' The named attributes of a difference; SetAttribute returns the attribute of that name,
    ''' adding it first when it is missing.
    ''' </summary>
    Public Class DifferenceAttributeCollection
        Inherits SmartAttributeCollectionBase

        Public Sub New(pobjParent As ISmartComponent)
            MyBase.New(pobjParent)
        End Sub

        ''' <summary>
        ''' Shadows hides the base indexer so that lookups by name return the typed
        ''' SmartAttributeBase.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(pstrName As String) As SmartAttributeBase
            Get
                Return MyBase.Item(pstrName)
            End Get
        End Property

        ''' <summary>
        ''' This relies on the base indexer giving Nothing for an unknown name.
        ''' </summary>
        Public Function Contains(pstrName As String) As Boolean
            Return MyBase.Item(pstrName) IsNot Nothing
        End Function

        Public Function SetAttribute(pstrName As String) As SmartAttributeBase
            ' The name is used for both of the first two arguments. Re-reading through the indexer
            ' returns the stored instance, and a name is never added twice.
            If Not Contains(pstrName) Then List.Add(New SmartAttributeBase(pstrName, pstrName, Nothing))
            Return Me(pstrName)
        End Function
    End Class

    ''' <summary>The difference of one interface, with the differences of its properties.</summary>
    Public Class InterfaceDifference
        Inherits DifferenceBase

        Private ReadOnly mobjProperties As PropertyDifferenceCollection

        ''' <summary>
        ''' Setting State and DefUID first creates those attributes, and the icon "InterfaceDef" is
        ''' added after them.
        ''' </summary>
        Public Sub New(pobjState As DifferenceState, pstrInterfaceDefinitionUID As String)
            State = pobjState
            DefUID = pstrInterfaceDefinitionUID
            Attributes.SetAttribute("Icon").Value = "InterfaceDef"
            mobjProperties = New PropertyDifferenceCollection(Me)
        End Sub

        Public ReadOnly Property Properties As PropertyDifferenceCollection
            Get
                Return mobjProperties
            End Get
        End Property

        Public Overrides ReadOnly Property Children As ISmartComponentCollection
            Get
                Return mobjProperties
            End Get
        End Property

        Public Overrides ReadOnly Property SupportsChildren As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    ''' <summary>The difference of one object, with the differences of its interfaces.</summary>
    Public Class ObjectDifference
        Inherits DifferenceBase

        ''' <summary>
        ''' Created when the field is initialized, with no parent, unlike the property collection of
        ''' InterfaceDifference.
        ''' </summary>
        Private ReadOnly mobjInterfaces As New SPF.Client.Collections.SmartArrayList()

        Public Sub New(pobjState As DifferenceState, pstrClassDefinitionUID As String)
            State = pobjState
            DefUID = pstrClassDefinitionUID
            ' Marks the object difference with the "ClassDef" icon.
            Attributes.SetAttribute("Icon").Value = "ClassDef"
        End Sub

        Public ReadOnly Property Interfaces As SPF.Client.Collections.SmartArrayList
            Get
                Return mobjInterfaces
            End Get
        End Property

        Public Overrides ReadOnly Property Children As ISmartComponentCollection
            Get
                Return mobjInterfaces
            End Get
        End Property

        Public Overrides ReadOnly Property SupportsChildren As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

End Namespace
