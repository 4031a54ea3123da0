' Presents one XML element from a property comparison as a read-only smart component. The
' constructor turns each XML attribute of the element into a CompareResultAttribute held in a
' CompareResultAttributeCollection. Name and DisplayName are found through the attribute called
' Name. Every attribute reports a string type, a white background and a read-only state, whatever
' is assigned to it. Children, related components, Type and Description return Nothing, while
' GetNode gives back a shallow copy of the element through ICompareResult.
Imports System.Xml
Imports SPF.SmartComponentModel
Imports SPF.Client.Schema.Interface
Imports System.Windows.Forms
Imports SPF.Client.Configuration

Namespace Schema.Model
    Public Class ComparePropertiesResult
        Implements ISmartComponent
        Implements ICompareResult

        ''' <summary>
        ''' Snapshot of the element's attributes taken in the constructor; attributes added to the
        ''' XML afterwards do not appear here.
        ''' </summary>
        Private mcolAttributes As CompareResultAttributeCollection
        Private mobjParent As ISmartComponent
        ''' <summary>
        ''' Kept only so that GetNode can clone it.
        ''' </summary>
        Private melemProperty As XmlElement
        Public Event AttributeBackColorChanged As ISmartComponent.AttributeBackColorChangedEventHandler Implements ISmartComponent.AttributeBackColorChanged
        Public Event AttributeReadOnlyChanged As ISmartComponent.AttributeReadOnlyChangedEventHandler Implements ISmartComponent.AttributeReadOnlyChanged
        Public Event AttributeValueChanged As ISmartComponent.AttributeValueChangedEventHandler Implements ISmartComponent.AttributeValueChanged

        Public Sub New(ByVal pelemProperty As XmlElement, ByVal pobjparent As ISmartComponent)
            Me.melemProperty = pelemProperty
            ' Me is passed as the parent, so every attribute's Parent is this result object rather
            ' than pobjparent.
            mcolAttributes = New CompareResultAttributeCollection(Me, pelemProperty)
            mobjParent = pobjparent
        End Sub

        Public ReadOnly Property Type() As ISmartAttribute Implements ISmartComponent.Type
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Attributes() As ISmartAttributeCollection Implements ISmartComponent.Attributes
            Get
                Return mcolAttributes
            End Get
        End Property

        Public ReadOnly Property Children() As ISmartComponentCollection Implements ISmartComponent.Children
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Description() As ISmartAttribute Implements ISmartComponent.Description
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property DisplayName() As ISmartAttribute Implements ISmartComponent.DisplayName
            Get
                ' Looks up the XML attribute named Name; if the element has none, the collection
                ' returns Nothing, and so does this property.
                Return DirectCast(mcolAttributes("Name"), ISmartAttribute)
            End Get
        End Property

        Public Function GetRelatedSmartComponents(ByVal pstrEdgeDefUID As String) As ISmartComponentCollection Implements ISmartComponent.GetRelatedSmartComponents
            Return Nothing
        End Function

        Public Function GetRelatedSmartComponents(ByVal pstrEdgeDefUID As String, ByVal pblnCacheOnly As Boolean) As ISmartComponentCollection Implements ISmartComponent.GetRelatedSmartComponents
            Return Nothing
        End Function

        Public ReadOnly Property Icon() As ISmartAttribute Implements ISmartComponent.Icon
            Get
                ' Builds a fresh attribute on every call, named Icon with the string value
                ' attribute, so two reads never return the same instance.
                Return New CompareResultAttribute("Icon", "attribute", Me)
            End Get
        End Property

        Public ReadOnly Property Name() As ISmartAttribute Implements ISmartComponent.Name
            Get
                Return DirectCast(mcolAttributes("Name"), ISmartAttribute)
            End Get
        End Property

        Public ReadOnly Property SupportsAttributes() As Boolean Implements ISmartComponent.SupportsAttributes
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SupportsChildren() As Boolean Implements ISmartComponent.SupportsChildren
            Get
                Return False
            End Get
        End Property

        Public Function GetNode() As XmlNode Implements ICompareResult.GetNode
            ' CloneNode(False) copies the element and its attributes but not its child nodes, and
            ' the copy has no parent, so changes to it leave the original element untouched.
            Return DirectCast(melemProperty.CloneNode(False), XmlNode)
        End Function

    End Class

    Public Class CompareResultAttributeCollection
        Inherits CollectionBase
        Implements ISmartAttributeCollection

        Private mobjParent As ISmartComponent

        ''' <summary>
        ''' Walks the element's attributes in their order on the element and wraps each one; an
        ''' element with no attributes yields an empty collection.
        ''' </summary>
        Public Sub New(ByVal pobjParent As ISmartComponent, ByVal pelemXml As XmlElement)
            Dim objCurrAtt As XmlAttribute

            ' Set before the loop because each CompareResultAttribute receives this parent when it
            ' is created.
            mobjParent = pobjParent

            For Each objCurrAtt In pelemXml.Attributes
                InnerList.Add(New CompareResultAttribute(objCurrAtt, mobjParent))
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As ISmartAttribute Implements ISmartAttributeCollection.Item
            Get
                ' An index outside 0 to Count-1 throws from the inner ArrayList.
                Return CType(InnerList(index), ISmartAttribute)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal id As String) As ISmartAttribute Implements ISmartAttributeCollection.Item
            Get
                Dim objTemp As ISmartAttribute

                ' Linear scan that returns the first attribute whose Name equals id; names from
                ' one XML element cannot repeat, and a miss gives Nothing.
                For Each objTemp In InnerList
                    If objTemp.Name = id Then
                        Return objTemp
                    End If
                Next

                Return Nothing
            End Get
        End Property

        Public Function GetEnumerator() As ISmartAttributeEnumerator Implements ISmartAttributeCollection.GetEnumerator
            ' Wraps the inner list's enumerator in the shared SmartAttributeEnumerator type so
            ' that callers get an ISmartAttributeEnumerator.
            Return New SPF.SmartComponents.SmartAttributeCollectionBase.SmartAttributeEnumerator(InnerList.GetEnumerator())
        End Function

    End Class

    ''' <summary>
    ''' A name and string value taken from one XML attribute; every settable ISmartAttribute member
    ''' ignores assignments, so the fields never change after construction.
    ''' </summary>
    Public Class CompareResultAttribute
        Implements ISmartAttribute

        Private mstrName As String
        Private mstrValue As String
        Private mobjParent As ISmartComponent

        Public Sub New(ByVal pobjXMLAttribute As XmlAttribute, ByVal pobjParent As ISmartComponent)
            ' Copies the XmlAttribute's Name and Value strings, so later edits to the XML are not
            ' reflected here.
            Me.New(pobjXMLAttribute.Name, pobjXMLAttribute.Value, pobjParent)
        End Sub

        Public Sub New(ByVal pstrName As String, ByVal pstrValue As String, ByVal pobjParent As ISmartComponent)
            mstrName = pstrName
            mstrValue = pstrValue
            mobjParent = pobjParent
        End Sub

        Public Property BackColor() As System.Drawing.Color Implements SmartComponentModel.ISmartAttribute.BackColor
            Get
                ' Fixed white; the setter below discards any value.
                Return System.Drawing.Color.White
            End Get
            Set(ByVal Value As System.Drawing.Color)

            End Set
        End Property

        Public ReadOnly Property DisplayName() As String Implements SmartComponentModel.ISmartAttribute.DisplayName
            Get
                Return mstrName
            End Get
        End Property

        Public Property DisplayValue() As String Implements SmartComponentModel.ISmartAttribute.DisplayValue
            Get
                Return mstrValue
            End Get
            Set(ByVal Value As String)

            End Set
        End Property

        Function GetEnumeratedList() As SmartComponentModel.ISmartComponentCollection Implements SmartComponentModel.ISmartAttribute.GetEnumeratedList
            Return Nothing
        End Function

        Public Property IsHidden() As Boolean Implements SmartComponentModel.ISmartAttribute.IsHidden
            Get
                Return False
            End Get
            Set(ByVal Value As Boolean)

            End Set
        End Property

        Public Property IsReadOnly() As Boolean Implements SmartComponentModel.ISmartAttribute.IsReadOnly
            Get
                Return True
            End Get
            Set(ByVal Value As Boolean)

            End Set
        End Property

        Public ReadOnly Property Name() As String Implements SmartComponentModel.ISmartAttribute.Name
            Get
                Return mstrName
            End Get
        End Property

        Public ReadOnly Property Parent() As SmartComponentModel.ISmartComponent Implements SmartComponentModel.ISmartAttribute.Parent
            Get
                Return mobjParent
            End Get
        End Property

        Public ReadOnly Property Type() As SmartComponentModel.SmartAttributeTypes Implements SmartComponentModel.ISmartAttribute.Type
            Get
                ' Matches Value, which is always the stored string.
                Return SmartComponentModel.SmartAttributeTypes.sptString
            End Get
        End Property

        Public Property Value() As Object Implements SmartComponentModel.ISmartAttribute.Value
            Get
                ' Returns the same string as DisplayValue; the setter is empty, so assignments are
                ' lost.
                Return mstrValue
            End Get
            Set(ByVal Value As Object)

            End Set
        End Property

        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            ' Every attribute compares equal to any object, so sorting these leaves their order up
            ' to the sort algorithm.
            Return 0
        End Function

    End Class

End Namespace
