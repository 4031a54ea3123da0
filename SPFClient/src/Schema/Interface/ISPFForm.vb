' Gives a form object three operations: fetching its computed definition from the server, listing
' its sections, and saving it. GetFormDefinition sends the form's own object node in a
' GetFormDefByOBID request and builds a structured collection from the reply's Container element.
' GetFormSections follows SPFFormSection relationships in which the form is end 1. Save posts the
' form in an InternalLoader request and returns any failures as a list.
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection

namespace Schema.Interface

''' <summary>
''' Forms Scoped Interface
''' </summary>
''' <remarks></remarks>
Public Class ISPFForm
    Inherits InterfaceBase


    Public Sub New(ByVal pobjParent As ClassBase)
        MyBase.New("ISPFForm", pobjParent)
    End Sub
    Protected Overrides Sub OnInitialiseProperties()

    End Sub
    ''' <summary>
    ''' Gets the form definition.
    ''' </summary>
    ''' <returns>StructuredObjectCollection.</returns>
    ''' <remarks></remarks>
    Public Function GetFormDefinition() As StructuredObjectCollection
        Dim ldomResponse As Xml.XmlDocument
        ' The request is constructed directly here, whereas Save obtains its request from the
        ' session.
        Dim lobjServerRequest As New Administration.ServerRequest(IObject.SPFSession, "GetFormDefByOBID")

        lobjServerRequest.AddQueryElement(IObject.GetObjectNode)

        lobjServerRequest.Execute()
        ldomResponse = lobjServerRequest.Response
        ' Only the first Container element in the reply is used. If there is none, Item(0) yields
        ' Nothing, and that value is passed to InstantiateContainer.
        Return IObject.SPFSession.InstantiateContainer(ldomResponse.GetElementsByTagName("Container").Item(0)).GetStructure
    End Function
    ''' <summary>
    ''' Gets the form sections.
    ''' </summary>
    ''' <returns>IRelDictionary.</returns>
    ''' <remarks></remarks>
    Public Function GetFormSections() As IRelDictionary
        Return IObject.GetEnd1Relationships.GetRels("SPFFormSection")
    End Function
    ''' <summary>
    ''' Saves this instance.
    ''' </summary>
    ''' <returns>ArrayList.</returns>
    ''' <remarks></remarks>
    Public Function Save() As ArrayList
        Dim lobjRequest As Administration.ServerRequest
        Dim lobjObjectDic As IObjectDictionary

        lobjRequest = IObject.SPFSession.CreateRequest("InternalLoader")
        ' The form is wrapped in a one-item dictionary so that it can be written in InternalLoader
        ' node form.
        lobjObjectDic = New ObjectDictionary(IObject.SPFSession)
        lobjObjectDic.Add(IObject)
        lobjRequest.AddQueryElement(lobjObjectDic.GetNode(NodeOutputTypes.InternalLoader))
        lobjRequest.Execute()
        If lobjRequest.HasFailures Then
            Return lobjRequest.GetFailureExceptions
        End If
        ' On success an empty list is returned, not Nothing, so callers can check Count without a
        ' null test.
        Return New ArrayList
    End Function

    Public Function GetNodeText() As String
        Return Nothing
    End Function
End Class
end namespace
