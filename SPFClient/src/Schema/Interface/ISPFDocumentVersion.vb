' Wraps the ISPFDocumentVersion interface, mapping the version number, the checkout and superseded
' flags and the dynamic status onto named schema properties, with methods that reach outward from
' this version. GetDocumentRevision walks the revision-to-version relationship backwards.
' GetLatestVersionForView asks the server which version object to display.
' CheckForReferenceDocuments expands this version's nested document structure and flattens it with
' the recursive GetNestedReferences.
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model

Namespace Schema.Interface

    Public Class ISPFDocumentVersion

        Inherits InterfaceBase

        Protected Overrides Sub OnInitialiseProperties()
        End Sub

        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFDocumentVersion", pobjParent)
        End Sub

        Public Property SPFDocVersion() As Integer
            Get
                Return Me.Properties.Item("SPFDocVersion").ToInteger
            End Get
            Set(ByVal Value As Integer)
                Me.Properties.Item("SPFDocVersion").SetValue(Value)
            End Set
        End Property

        Public Property SPFIsDocVersionCheckedOut() As Boolean
            Get
                ' Unlike the other getters, this one tolerates the property being absent from the
                ' collection and reports False instead of looking it up.
                If Not Me.Properties.Contains("SPFIsDocVersionCheckedOut") Then Return False
                Return Me.Properties.Item("SPFIsDocVersionCheckedOut").ToBoolean
            End Get
            Set(ByVal Value As Boolean)
                Me.Properties.Item("SPFIsDocVersionCheckedOut").SetValue(Value)
            End Set
        End Property

        Public Property SPFIsDocVersionSuperseded() As Boolean
            Get
                Return Me.Properties.Item("SPFIsDocVersionSuperseded").ToBoolean
            End Get
            Set(ByVal Value As Boolean)
                Me.Properties.Item("SPFIsDocVersionSuperseded").SetValue(Value)
            End Set
        End Property

        Public Property SPFVersionSupersededDate() As SPFDate
            Get
                Return Me.Properties.Item("SPFVersionSupersededDate").ToDate
            End Get
            Set(ByVal Value As SPFDate)
                Me.Properties.Item("SPFVersionSupersededDate").SetValue(Value)
            End Set
        End Property

        Public Property DynStatus() As Boolean
            Get
                Return Me.Properties.Item("DynStatus").ToBoolean
            End Get
            Set(ByVal Value As Boolean)
                Me.Properties.Item("DynStatus").SetValue(Value)
            End Set
        End Property
        Public Property DynMessage() As String
            Get
                Return Me.GetPropertyStringOrBlank("DynMessage")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("DynMessage").SetValue(Value)
            End Set
        End Property
        Public Overridable Function GetDocumentRevision() As ISPFDocumentRevision
            ' Here the version is the End2 of SPFRevisionVersions, so the owning revision is taken
            ' from the End1s. The first one is returned, or Nothing if the version has no
            ' revision.
            Dim objDocRevDict As IObjectDictionary = Me.IObject.GetEnd2Relationships.GetRels("SPFRevisionVersions", ExpandRelationSource.Client).GetEnd1s

            If objDocRevDict.Count > 0 Then
                Return objDocRevDict.Item(0).Interfaces.Item("ISPFDocumentRevision")
            Else
                Return Nothing
            End If
        End Function
        Public Function GetLatestVersionForView(pblnGetLatestVersion As Boolean) As IObject
            Dim objXmlDoc As Xml.XmlDocument
            Dim objContainerNode As Xml.XmlNode
            Dim objDictionary As ObjectDictionary

            Dim objIObject As IObject = Nothing
            ' The request uses this object's node as the query. The
            ' GetLatestVersionForVersionObject element is added only when the flag is True, so
            ' passing False sends no such element at all rather than a False value.
            Dim objServerRequest As ServerRequest = GetClass.SPFSession.CreateRequest("GetLatestVersionForView")
            objServerRequest.AddQueryElement(Me.IObject.GetObjectNode)
            If pblnGetLatestVersion Then
                objServerRequest.AddQueryElement("GetLatestVersionForVersionObject", pblnGetLatestVersion.ToString)
            End If
            objServerRequest.Execute()
            ' The first server exception is rethrown before failures are checked, and either one
            ' ends the call before the response is read.
            If objServerRequest.HasExceptions Then Throw CType(objServerRequest.GetExceptions(0), Exception)
            If objServerRequest.HasFailures Then Throw objServerRequest.GetFailureException

            objXmlDoc = objServerRequest.Response
            If Not objXmlDoc Is Nothing Then
                ' The reply's Container node is turned into client objects, and the IObject of the
                ' first structured entry becomes the result. Nothing is returned when there is no
                ' response or the container yields no objects.
                objContainerNode = objXmlDoc.SelectSingleNode("/Reply/Container")
                objDictionary = GetClass.SPFSession.InstantiateContainer(objContainerNode)

                If objDictionary.Count > 0 Then
                    objIObject = objDictionary.GetStructure()(0).IObject
                End If
            End If
            Return objIObject
        End Function

        'Checks whether reference documents exist for the selected document
        'before redirecting to the read-only view in the thin client
        Public Function CheckForReferenceDocuments(pstrIncludeHiddenFiles As String) As IObjectDictionary
            Dim objDictReferenceDocs As New ObjectDictionary(GetClass.SPFSession)
            Dim objDictDocVersions As New ISPFDocVersionDictionary(GetClass.SPFSession)

            ' Only a version that carries ISPFFileComposition is expanded. For any other version
            ' the dictionary stays empty and an empty result is returned.
            If Me.IObject.Interfaces.Contains("ISPFFileComposition") Then
                objDictDocVersions.Add(Me.IObject)
            End If

            Dim colStructStructure As StructuredObjectCollection = Nothing

            If objDictDocVersions.Count > 0 Then
                colStructStructure = objDictDocVersions.ExpandDocNestedStructure("-1", String.Empty, pstrIncludeHiddenFiles)
                ' The first structured entry serves as the root. The root itself is never added to
                ' the result, only its descendants.
                Dim objRootDocVersionObject As StructuredObject = colStructStructure.Item(0)
                GetNestedReferences(objRootDocVersionObject, objDictReferenceDocs)
            End If

            Return objDictReferenceDocs
        End Function

        Private Sub GetNestedReferences(ByVal pobjChildObject As StructuredObject, ByRef pobjDictReferenceDocuments As ObjectDictionary)

            Dim objChildIObject As IObject = Nothing
            Dim objSubChildObject As StructuredObject = Nothing

            ' Each call adds the children and grandchildren of the given node, then recurses from
            ' any grandchild that has children, so every depth is reached. For example, with
            ' R→A→B→C→D, the call on R adds A and B, then the call on B adds C and D.
            For Each objSubChildObject In pobjChildObject.Children
                objChildIObject = objSubChildObject.IObject
                pobjDictReferenceDocuments.Add(objChildIObject)
                For Each objSubSubChildObject As StructuredObject In objSubChildObject.Children
                    objChildIObject = objSubSubChildObject.IObject
                    pobjDictReferenceDocuments.Add(objChildIObject)
                    If objSubSubChildObject.Children.Count > 0 Then
                        pobjDictReferenceDocuments.Add(objChildIObject)
                        GetNestedReferences(objSubSubChildObject, pobjDictReferenceDocuments)
                    End If
                Next
            Next

        End Sub
    End Class
End Namespace
