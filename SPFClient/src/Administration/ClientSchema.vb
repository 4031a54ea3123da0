Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Interface

Namespace Administration
    ''' <summary>
    ''' The schema objects (class, relationship and edge definitions...) this session has looked
    ''' up, kept in one container so each is fetched from the server only once.
    ''' </summary>
    Public Class ClientSchema

        Private mobjSPFSession As SPFSession
        Private mobjContainer As ContainerObjectDictionary

        Public Sub New(ByVal pobjSPFSession As SPFSession)
            mobjSPFSession = pobjSPFSession
            mobjContainer = New ContainerObjectDictionary(pobjSPFSession)
        End Sub

        Public ReadOnly Property Container() As ContainerObjectDictionary
            Get
                Return mobjContainer
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal pstrClassDefinitionUID As String) As IClassDef
            Get
                Return Item(pstrClassDefinitionUID, Nothing)
            End Get
        End Property

        ''' <summary>
        ''' The class definition of the given UID, looked for in the given container, then in this
        ''' schema, the session's master collection and last on the server (SCHEMA domain). One
        ''' found outside this schema is added to it. Nothing when the server has none.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal pstrClassDefinitionUID As String, ByVal pobjContainer As IObjectDictionary) As IClassDef
            Get
                Dim objClassDef As IObject = Nothing
                If pobjContainer IsNot Nothing AndAlso pobjContainer.Contains(pstrClassDefinitionUID) Then
                    objClassDef = pobjContainer.Item(pstrClassDefinitionUID)
                ElseIf mobjContainer.Contains(pstrClassDefinitionUID) Then
                    objClassDef = mobjContainer.Item(pstrClassDefinitionUID)
                Else
                    objClassDef = mobjSPFSession.MasterCollection.GetByUID(pstrClassDefinitionUID)
                    If objClassDef Is Nothing Then objClassDef = mobjSPFSession.GetObjectByUIDAndDomain(pstrClassDefinitionUID, "SCHEMA")
                    If objClassDef Is Nothing Then Return Nothing
                    mobjContainer.Add(objClassDef)
                End If
                Return CType(objClassDef.Interfaces("IClassDef"), IClassDef)
            End Get
        End Property

    End Class
End Namespace
