' Pairs an edge definition with the parent object it is shown for, together with a cascade name, a
' relationship count and a relationship time. The constructors chain down to the five-argument
' one. When these values are not given, they fill in an empty cascade name, a count of -1 and an
' empty time. Only CascadeName can change after construction, and its getter may replace a value
' that starts with # by a resource string.
Imports SPF.Client.Schema.Interface


Namespace Schema.Model
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary> A class to handle an EdgeDefinition for a given parent object. </summary>
    ''' <remarks>
    ''' This class provides a property for the EdgeDef and the parent object, but also stores
    ''' attributes for that edgedef: the cascade name, the relationship count and the relationship
    ''' time. The cascade name is read from the SPFEdgeCascade property of the ISPFEdgeDefExt
    ''' interface unless it has been explicitly specified.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------------------
    Public Class EdgeDefForRole

#Region "Member Variables"

        Private mobjParentObject As IObject
        Private mobjEdgeDef As IEdgeDef

        ''' <summary>
        ''' Starts empty so the StartsWith call in CascadeName works when neither the argument nor
        ''' the edge definition supplies a name.
        ''' </summary>
        Private mstrCascadeName As String = ""
        Private mintRelCount As Integer
        Private mstrRelTime As String

#End Region 'Member Variables

#Region "Construction and Initialization Code"
        Public Sub New(ByVal pobjEdgeDef As IEdgeDef, ByVal pobjParentObject As IObject)
            Me.New(pobjEdgeDef, pobjParentObject, "")
        End Sub

        Public Sub New(ByVal pobjEdgeDef As IEdgeDef, ByVal pobjParentObject As IObject, ByVal pstrCascadeName As String)
            Me.New(pobjEdgeDef, pobjParentObject, pstrCascadeName, -1)
        End Sub

        Public Sub New(ByVal pobjEdgeDef As IEdgeDef, ByVal pobjParentObject As IObject, ByVal pstrCascadeName As String, ByVal pintRelCount As Integer)
            Me.New(pobjEdgeDef, pobjParentObject, pstrCascadeName, pintRelCount, "")
        End Sub

        Public Sub New(ByVal pobjEdgeDef As IEdgeDef, ByVal pobjParentObject As IObject, ByVal pstrCascadeName As String, ByVal pintRelCount As Integer, ByVal pstrRelTime As String)
            Dim objSPFEdgeDefExt As IInterface
            mobjEdgeDef = pobjEdgeDef
            mobjParentObject = pobjParentObject
            mintRelCount = pintRelCount
            mstrRelTime = pstrRelTime
            ' pstrCascadeName must not be Nothing, since its Length is read; an empty string means
            ' the name is looked up on the edge definition.
            If pstrCascadeName.Length > 0 Then
                mstrCascadeName = pstrCascadeName
            Else
                ' Both the ISPFEdgeDefExt interface and its SPFEdgeCascade property are checked
                ' with Contains first, so an edge definition lacking either leaves the name empty
                ' instead of failing.
                If pobjEdgeDef.IObject.Interfaces.Contains("ISPFEdgeDefExt") Then
                    objSPFEdgeDefExt = pobjEdgeDef.IObject.Interfaces.Item("ISPFEdgeDefExt")
                    If objSPFEdgeDefExt.Properties.Contains("SPFEdgeCascade") Then
                        mstrCascadeName = objSPFEdgeDefExt.Properties.Item("SPFEdgeCascade").DisplayValue
                    End If
                End If
            End If
        End Sub

#End Region

#Region "External Properties/Methods"


        Public Property CascadeName() As String
            Get
                ' A value such as #12 is resolved as resource 12, and the result overwrites the
                ' field, so the lookup runs only once; the text after # must be numeric or CInt
                ' throws.
                If mstrCascadeName.StartsWith("#") Then mstrCascadeName = SPF.Client.Resources.SPFResources.GetString(CInt(mstrCascadeName.Substring(1)))
                Return mstrCascadeName
            End Get
            Set(ByVal Value As String)
                mstrCascadeName = Value
            End Set
        End Property

        ReadOnly Property EdgeDef() As IEdgeDef
            Get
                Return mobjEdgeDef
            End Get
        End Property

        ReadOnly Property ParentObject() As IObject
            Get
                Return mobjParentObject
            End Get
        End Property

        ReadOnly Property RelCount() As Integer
            Get
                Return mintRelCount
            End Get
        End Property

        ReadOnly Property RelTime() As String
            Get
                Return mstrRelTime
            End Get
        End Property

#End Region 'External Properties/Methods
    End Class
End Namespace
