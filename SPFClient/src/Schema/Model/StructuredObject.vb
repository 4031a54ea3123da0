' Wraps an IObject as a node in a tree of smart components, and each node owns a
' StructuredObjectCollection of children that is created with the node as its owner. Container and
' ColumnSetUID are not stored on the node; they are read from the top collection, which GetTop
' reaches through the parent collection, so both require a node built with a parent collection.
' Most ISmartComponent members forward to the wrapped IObject, and name, description and icon name
' are wrapped in new SmartAttributeBase instances on each read. The Properties SortedList is
' created on first access.
Imports System
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Interface
Imports SPF.Client.Schema
Imports SPF.Client.Schema.Model
Imports System.Xml.Linq
Imports SPF.SmartComponents
Imports SPF.SmartComponentModel
Imports Pelrenor.PPM.Common

Namespace Schema.Model

	Public Class StructuredObject
		Implements ISmartComponent

#Region "Member Variables"
		''' <summary>
		''' Only the two-argument constructor sets this field. GetTop depends on it, so nodes made
		''' with the other constructors have no route to Container or ColumnSetUID.
		''' </summary>
		Private mobjParentCollection As StructuredObjectCollection
		Private mobjIObject As IObject
		Private mobjChildren As StructuredObjectCollection
		Private mcolProperties As SortedList
#End Region

#Region "Events"
		Public Event AttributeValueChanged(ByVal type As SmartComponentModel.ISmartAttribute) Implements SmartComponentModel.ISmartComponent.AttributeValueChanged

		Public Event AttributeBackColorChanged(ByVal type As SmartComponentModel.ISmartAttribute) Implements SmartComponentModel.ISmartComponent.AttributeBackColorChanged

		Public Event AttributeReadOnlyChanged(ByVal type As SmartComponentModel.ISmartAttribute) Implements SmartComponentModel.ISmartComponent.AttributeReadOnlyChanged
#End Region

#Region "Constructors"
		''' <summary>
		''' Chains to the IObject constructor first, so the children collection already exists
		''' before the parent link is recorded.
		''' </summary>
		Public Sub New(ByVal pobjParentCollection As StructuredObjectCollection, ByVal pobjBaseObject As SPF.Client.Schema.Interface.IObject)
			Me.New(pobjBaseObject)
			mobjParentCollection = pobjParentCollection
		End Sub
		Public Sub New(ByVal pobjIObject As SPF.Client.Schema.Interface.IObject)
			mobjIObject = pobjIObject
			mobjChildren = New StructuredObjectCollection(Me)
		End Sub
		''' <summary>
		''' Leaves the IObject unset and builds a children collection with no owner, so members that
		''' read the IObject, such as SPFSession, Name and Attributes, have nothing to read.
		''' </summary>
		Public Sub New()
			mobjChildren = New StructuredObjectCollection()
		End Sub
#End Region

#Region "Properties"
		Public ReadOnly Property IObject() As SPF.Client.Schema.Interface.IObject
			Get
				Return mobjIObject
			End Get
		End Property

		''' <summary>
		''' The list is created lazily on first read, so callers should go through this property
		''' rather than the field, which may still be Nothing.
		''' </summary>
		Public ReadOnly Property Properties() As SortedList
			Get
				If mcolProperties Is Nothing Then mcolProperties = New SortedList

				Return mcolProperties
			End Get
		End Property

		Public ReadOnly Property SPFSession() As SPF.Client.Administration.SPFSession
			Get
				Return IObject.SPFSession
			End Get
		End Property

		Public ReadOnly Property ParentCollection() As StructuredObjectCollection
			Get
				Return mobjParentCollection
			End Get
		End Property

		Public ReadOnly Property Container() As SPF.Client.Schema.Collection.IObjectDictionary
			Get
				Return GetTop().Container
			End Get
		End Property

		Public ReadOnly Property ColumnSetUID() As String
			Get
				Return GetTop().ColumnSetUID
			End Get
		End Property

#End Region

#Region "Methods"
		''' <summary>
		''' Delegates to the parent collection's GetTop and adds no logic of its own.
		''' </summary>
		Friend Function GetTop() As StructuredObjectCollection
			Return ParentCollection.GetTop()
		End Function

		''' <summary>
		''' Children are always in progress, so the objects to work with are always within the 
		''' children collection of the parent object.  If the requested relationship is defined
		''' then retrieve only the in progress child objects that fulfill that relationship.
		''' </summary>
		Public Function GetRelatedSmartComponents(ByVal pstrEdgeDefUID As String) As SmartComponentModel.ISmartComponentCollection Implements SmartComponentModel.ISmartComponent.GetRelatedSmartComponents
			' Passes the edge definition UID straight to the wrapped IObject; this node's own
			' Children collection is not consulted here.
			Return (mobjIObject.GetRelatedSmartComponents(pstrEdgeDefUID))
		End Function

		''' <summary>
		''' Children are always in progress, so the objects to work with are always within the 
		''' children collection of the parent object.  If the requested relationship is defined
		''' then retrieve only the in progress child objects that fulfill that relationship.
		''' </summary>
		Public Function GetRelatedSmartComponents(ByVal pstrEdgeDefUID As String, ByVal pblnCacheOnly As Boolean) As SmartComponentModel.ISmartComponentCollection Implements SmartComponentModel.ISmartComponent.GetRelatedSmartComponents
			' Same forwarding as above, with the cache-only flag passed through unchanged.
			Return mobjIObject.GetRelatedSmartComponents(pstrEdgeDefUID, pblnCacheOnly)
		End Function

#End Region

#Region "ISmartComponent Interface"

		''' <summary>
		''' Always returns Nothing, so these nodes supply no type attribute.
		''' </summary>
		Public ReadOnly Property [Type]() As SmartComponentModel.ISmartAttribute Implements SmartComponentModel.ISmartComponent.Type
			Get
				Return (Nothing)
			End Get
		End Property

		''' <summary>
		''' Overridable so that a derived node can supply a different child set; here it returns the
		''' collection built in the constructor.
		''' </summary>
		Public Overridable ReadOnly Property Children() As SmartComponentModel.ISmartComponentCollection Implements SmartComponentModel.ISmartComponent.Children
			Get
				Return mobjChildren
			End Get
		End Property

		Private ReadOnly Property ISmartComponent_SupportsAttributes() As Boolean Implements SmartComponentModel.ISmartComponent.SupportsAttributes
			Get
				Return True
			End Get
		End Property

		Private ReadOnly Property ISmartComponent_SupportsChildren() As Boolean Implements SmartComponentModel.ISmartComponent.SupportsChildren
			Get
				Return True
			End Get
		End Property

		Private ReadOnly Property ISmartComponent_Attributes() As SmartComponentModel.ISmartAttributeCollection Implements SmartComponentModel.ISmartComponent.Attributes
			Get
				Return IObject.Attributes
			End Get
		End Property

		''' <summary>
		''' Builds a new attribute named Name from the current IObject.Name on every read.
		''' </summary>
		Private ReadOnly Property Name() As SmartComponentModel.ISmartAttribute Implements SmartComponentModel.ISmartComponent.Name
			Get
				Return (New SmartAttributeBase("Name", "Name", IObject.Name))
			End Get
		End Property

		''' <summary>
		''' Reuses the Name getter, so the display name and the name always carry the same value.
		''' </summary>
		Private ReadOnly Property ISmartComponent_DisplayName() As SmartComponentModel.ISmartAttribute Implements SmartComponentModel.ISmartComponent.DisplayName
			Get
				Return (Name)
			End Get
		End Property

		Private ReadOnly Property ISmartComponent_Description() As SmartComponentModel.ISmartAttribute Implements SmartComponentModel.ISmartComponent.Description
			Get
				Return (New SmartAttributeBase("Description", "Description", IObject.Description))
			End Get
		End Property

		''' <summary>
		''' Reports the icon through an attribute keyed IconName, built anew from IObject.IconName
		''' on each read.
		''' </summary>
		Private ReadOnly Property ISmartComponent_Icon() As SmartComponentModel.ISmartAttribute Implements SmartComponentModel.ISmartComponent.Icon
			Get
				Return (New SmartAttributeBase("IconName", "IconName", IObject.IconName))
			End Get
		End Property

#End Region

	End Class
End Namespace
