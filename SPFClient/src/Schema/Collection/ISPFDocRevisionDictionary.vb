' Wraps a dictionary of objects so that each entry is read through its ISPFDocumentRevision
' interface, and sends batch revision operations on all held entries to the server. Each operation
' creates a ServerRequest from the session, adds the node of every object in the dictionary plus
' named flags, and executes it. ValidateForSignOff and Revise build and return a new container
' from the reply. The SignOff overloads return this same dictionary once the request has run. The
' shorter SignOff overloads delegate to the fuller ones with PurgeSupersededVersions set to False.
Imports SPF.Client.Administration

Imports SPF.Diagnostics
Imports SPF.Client.Utilities
Imports SPF.Client.Schema.Interface
Imports SPF.Client.Schema.Model

Namespace Schema.Collection

''' ****************************************************************************
''' Namespace: SPF.Client.Schema.Collection 
''' Class   : ISPFDocRevisionDictionary 
''' <summary>
''' This class will handle an interface specific to documents. In here it is possible to handle the signoff mechanism.
''' </summary>
''' <remarks>
''' Responsibility:
''' </remarks>
''' <history>
''' </history>
''' ****************************************************************************

Public Class ISPFDocRevisionDictionary

    Inherits ObjectDictionary

#Region " Constructors "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initializes a new instance of the <see cref="ISPFDocRevisionDictionary"/> class.
    ''' </summary>
    ''' <param name="pobjSPFSession"></param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal pobjSPFSession As SPFSession)
        MyBase.New(pobjSPFSession)
    End Sub

#End Region

#Region " Default Item property "

    ''' <summary>
    ''' The base lookup yields the stored object, and its ISPFDocumentRevision interface is pulled
    ''' from its Interfaces collection on every read.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal uid As String) As ISPFDocumentRevision
        Get
            Return CType(MyBase.Item(uid).Interfaces("ISPFDocumentRevision"), ISPFDocumentRevision)
        End Get
    End Property

    Public Overloads ReadOnly Property ItemByOBID(ByVal obid As String) As ISPFDocumentRevision
        Get
            Return CType(MyBase.ItemByObid(obid).Interfaces("ISPFDocumentRevision"), ISPFDocumentRevision)
        End Get
    End Property

    ''' <summary>
    ''' Only the underlying IObject is stored, so Item and ItemByOBID must re-derive the revision
    ''' interface when read.
    ''' </summary>
    Public Overloads Sub Add(ByVal value As ISPFDocumentRevision)
        MyBase.Add(value.IObject)
    End Sub

#End Region

#Region " Sign-Off "


    ''' <summary>
    ''' Sends every held object with NestedLevel 1 and returns a new container built from
    ''' /Reply/Container. The dictionary itself is left as it was.
    ''' </summary>
    Public Function ValidateForSignOff() As IObjectDictionary
        Dim request As ServerRequest = Me.SPFSession.CreateRequest("ValidateForSignOff")

        request.AddQueryElement(Me.GetObjectsNode)
        request.AddQueryElement("NestedLevel", "1")
        
        request.Execute()

        Return SPFSession.InstantiateContainer(request.Response.SelectSingleNode("/Reply/Container"))

    End Function


    ''' <summary>
    ''' False resolves to the Boolean overload, so this is SignOff with PurgeSupersededVersions
    ''' False and no updated-properties container.
    ''' </summary>
    Public Function SignOff(ByVal pbAllowWorkingRefs As Boolean) As IObjectDictionary
        SignOff(pbAllowWorkingRefs, False)
        Return Me
    End Function

    ''' <summary>
    ''' Forwards to the three-argument overload with PurgeSupersededVersions False, so the
    ''' container's updated properties still travel with the request.
    ''' </summary>
    Public Function SignOff(ByVal pbAllowWorkingRefs As Boolean, ByVal pobjContainer As IObjectDictionary) As IObjectDictionary
        Me.SignOff(pbAllowWorkingRefs, pobjContainer, False)

        Return Me
    End Function


    Public Function SignOff(ByVal pblnAllowWorkingRefs As Boolean, ByVal pblnPurgeSupersededVersions As Boolean) As IObjectDictionary
        Dim request As ServerRequest = Me.SPFSession.CreateRequest("SignOffObjs")
        request.AddQueryElement(Me.GetObjectsNode)

        ' Boolean.ToString sends the flag as the text "True" or "False", and the same text is
        ' written to the runtime trace.
        request.AddQueryElement("AllowWorkingRefs", pblnAllowWorkingRefs.ToString())
        Tracing.Info(TracingTypes.runtime, "Allow working references flag is set to:" + pblnAllowWorkingRefs.ToString())

        request.AddQueryElement("PurgeSupersededVersions", pblnPurgeSupersededVersions.ToString())
        Tracing.Info(TracingTypes.runtime, "Purge superseded versions flag is set to:" + pblnPurgeSupersededVersions.ToString())

        ' Asks the server to use the SignOffColumnSet column set for this request.
        request.AddQueryElement("ColumnSet", "SignOffColumnSet")

        request.Execute()

        Return Me
    End Function


    Public Function SignOff(ByVal pbAllowWorkingRefs As Boolean, ByVal pobjContainer As IObjectDictionary, ByVal pblnPurgeSupersededVersions As Boolean) As IObjectDictionary
        Dim request As ServerRequest = Me.SPFSession.CreateRequest("SignOffObjs")
        request.AddQueryElement(Me.GetObjectsNode)

        request.AddQueryElement("AllowWorkingRefs", pbAllowWorkingRefs.ToString())
        Tracing.Info(TracingTypes.runtime, "Allow working references flag is set to:" + pbAllowWorkingRefs.ToString())

        request.AddQueryElement("PurgeSupersededVersions", pblnPurgeSupersededVersions.ToString())
        Tracing.Info(TracingTypes.runtime, "Purge superseded versions flag is set to:" + pblnPurgeSupersededVersions.ToString())

        request.AddQueryElement("ColumnSet", "SignOffColumnSet")

        ' The container is optional. When given, its UpdatedProperties node in InternalLoader form
        ' is sent with the sign-off, so property edits are submitted in the same request.
        If pobjContainer IsNot Nothing Then
            request.AddQueryElement(pobjContainer.GetNode("UpdatedProperties", NodeOutputTypes.InternalLoader))
        End If

        request.Execute()

        Return Me
    End Function
  
#End Region

#Region " Revise "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create a new document revision based on the object stked in the dictionary.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function Revise() As IObjectDictionary
        ' Asks for a new revision of every held object without copying files and with an empty
        ' column set. The created objects are read from /Reply/NewItems rather than from this
        ' dictionary.
        Dim request As ServerRequest = Me.SPFSession.CreateRequest("Revise")
        request.AddQueryElement(Me.GetObjectsNode)
        request.AddQueryElement("CopyFiles", "False")
        request.AddQueryElement("ColumnSet", "")
        request.Execute()

        Return Me.SPFSession.InstantiateContainer(request.Response.SelectSingleNode("/Reply/NewItems"))
    End Function
#End Region

End Class

End Namespace
