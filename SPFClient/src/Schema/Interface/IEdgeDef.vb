' Represents an edge definition and resolves which objects it reaches from a given starting
' object. GetObjects derives the relationship name and direction from the edge definition's UID
' and expands the matching relationships. IsDocument and GetDocumentVersion then swap any document
' master or revision it finds for that document's version object. The property accessors expose
' string settings such as valid end interfaces, path definition and property comparisons, and fall
' back to an empty string where values are missing.
Namespace Schema.Interface

    Public Class IEdgeDef : Inherits SPF.Client.Schema.Model.InterfaceBase
        ''' <summary>
        ''' Backing fields for SpecialRelation and RelationCount. Nothing in this class sets or
        ''' reads them, so their values come entirely from callers.
        ''' </summary>
        Private mblnSpecialRelation As Boolean
        Private mintRelationCount As Integer
        Private mstrCascadeName As String = ""


        Public Sub New(ByVal pobjParent As SPF.Client.Schema.Model.ClassBase)
            MyBase.New("IEdgeDef", pobjParent)

        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub


#Region "Properties"


        Public ReadOnly Property ISchemaObj() As SPF.Client.Schema.Interface.ISchemaObj
            Get
                Return CType(Me.IObject.Interfaces("ISchemaObj"), SPF.Client.Schema.Interface.ISchemaObj)
            End Get
        End Property

        ''' <summary>
        ''' Indicates if the relationship defined by this EdgeDef represents ClassDef and ExtClassDef
        ''' </summary>
        Public Property SpecialRelation() As Boolean
            Get
                Return mblnSpecialRelation
            End Get
            Set(ByVal Value As Boolean)
                mblnSpecialRelation = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds the relation's rel def name and the number of times used.
        ''' </summary>
        Public Property RelationCount() As Integer
            Get
                Return mintRelationCount
            End Get
            Set(ByVal Value As Integer)
                mintRelationCount = Value
            End Set
        End Property


        ''' <summary>
        ''' Hard-coded to False, so any caller reading this flag never treats an edge definition as
        ''' a configuration relationship.
        ''' </summary>
        Public ReadOnly Property IsConfigurationRelation() As Boolean
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Gets the valid end2 IDefs as a comma delimited string list.
        ''' </summary>
        Public ReadOnly Property ValidEndInterfaceDefUIDs() As String
            Get
                Return GetPropertyStringOrBlank("ValidEndInterfaceDefUIDs")
            End Get
        End Property

        ''' <summary>
        ''' Gets the property comparison from the connected ISimpleCriteria interface.
        ''' If an interface doesn't exist or the aspect on it is null the value returned is an empty sring.
        ''' </summary>
        ''' <returns>Comma delimited list of property comparisons.</returns>
        Public ReadOnly Property PropComparisons() As String
            Get
                ' A missing ISimpleCriteria interface, a missing PropComparisons property or a
                ' Nothing string value each returns an empty string rather than Nothing. Callers
                ' can therefore split the result without a null check.
                Dim objInt As SPF.Client.Schema.Model.IInterface = Me.IObject.Interfaces("ISimpleCriteria", False)
                If objInt Is Nothing Then Return ""
                If objInt.Properties.Contains("PropComparisons") = True Then
                    Dim objProp As SPF.Client.Schema.Model.Property = objInt.Properties("PropComparisons", False)
                    If objProp.ToString Is Nothing = False Then
                        Return objProp.ToString
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets the path definition of this EdgeDef.
        ''' If the property is null the value returned is an empty sring.
        ''' </summary>
        ''' <returns>A comma delimited list of paths.</returns>
        Public ReadOnly Property PathDefn() As String
            Get
                Return GetPropertyStringOrBlank("PathDefn")
            End Get
        End Property

#End Region


    
#Region "Public Methods"
        ''' <summary>
        ''' Edge definitions whose UID starts with "DYN_" encode direction in the fifth character.
        ''' "DYN_+Foo" follows Foo relationships from the base object as end 1 to their end 2
        ''' objects. "DYN_-Foo", or any character other than plus, follows Foo from end 2 back to
        ''' end 1. Any other UID is used directly as the relationship definition name and traversed
        ''' from end 1 to end 2.
        ''' </summary>
        Public Function GetObjects(ByVal pobjBaseObject As IObject) As SPF.Client.Schema.Collection.IObjectDictionary
            Dim objDirectRels As SPF.Client.Schema.Collection.IObjectDictionary
            ' Both dynamic branches expand from the server, so relationships not yet loaded on the
            ' client are included.
            If Me.IObject.UID.StartsWith("DYN_") Then
                If Me.IObject.UID.Substring(4, 1) = "+" Then
                    objDirectRels = CType(pobjBaseObject.GetEnd1Relationships.GetRels(Me.IObject.UID.Substring(5), SPF.Client.Schema.Collection.ExpandRelationSource.Server, True).GetEnd2s, SPF.Client.Schema.Collection.IObjectDictionary)
                Else
                    objDirectRels = CType(pobjBaseObject.GetEnd2Relationships.GetRels(Me.IObject.UID.Substring(5), SPF.Client.Schema.Collection.ExpandRelationSource.Server, True).GetEnd1s, SPF.Client.Schema.Collection.IObjectDictionary)
                End If
            Else
                objDirectRels = CType(pobjBaseObject.GetEnd1Relationships.GetRels(Me.IObject.UID, True).GetEnd2s, SPF.Client.Schema.Collection.IObjectDictionary)
            End If

            ' Copies the sorted flag so the result keeps the ordering behaviour of the expanded
            ' set while documents are replaced.
            Dim objDirectRelEnds As New SPF.Client.Schema.Collection.ObjectDictionary(Me.GetClass.SPFSession)
            objDirectRelEnds.Sorted = objDirectRels.Sorted
            For Each obj As IObject In objDirectRels
                ' A document master or revision is added as its version object instead. Callers of
                ' an edge therefore see versions for documents and the original object for
                ' everything else.
                If IsDocument(obj) = True Then
                    objDirectRelEnds.Add(GetDocumentVersion(obj).IObject)
                Else
                    objDirectRelEnds.Add(obj)
                End If
            Next
            Return objDirectRelEnds
        End Function

#End Region

#Region "Private Methods"

        Private Function IsDocument(ByVal pobjItem As IObject) As Boolean
            If pobjItem.Interfaces.Contains("ISPFDocumentMaster") Then
                Return True
            ElseIf pobjItem.Interfaces.Contains("ISPFDocumentRevision") Then
                Return True
            Else
                Return False
            End If
        End Function

        Private Function GetDocumentVersion(ByVal pobjItem As IObject) As ISPFDocumentVersion
            Dim objRev As [Interface].ISPFDocumentRevision = Nothing

            ' The master is checked first, so an object carrying both interfaces resolves through
            ' its master's revision rather than its own revision interface.
            If pobjItem.Interfaces.Contains("ISPFDocumentMaster") Then
                objRev = CType(pobjItem.Interfaces("ISPFDocumentMaster"), [Interface].ISPFDocumentMaster).GetDocumentRevision
            ElseIf pobjItem.Interfaces.Contains("ISPFDocumentRevision") Then
                objRev = CType(pobjItem.Interfaces("ISPFDocumentRevision"), [Interface].ISPFDocumentRevision)
            End If

            Return objRev.GetDocumentVersion
        End Function
#End Region

    End Class
End Namespace
