' Loads the client configuration that the server returns for a "GetClientInfo" request and spreads
' it into the session of the wrapped Windows client. The constructor runs Refresh at once. Refresh
' executes the request, keeps the reply document and calls DoChange, which reads user preferences,
' form purposes, relationship definitions, class-to-column-set pairs and accessible modules from
' fixed paths under /Reply, then raises OnChange. File types are fetched separately and cached on
' first read of FileTypes until RefreshFileTypes drops the cache. Dispose releases the reply and
' the client reference once, after calling OnInvalidate.
Namespace Forms
Public Class ClientUIConfiguration
    Implements IDisposable


#Region " Declarations "

    ''' <summary>
    ''' Raised at the end of each DoChange that completes, so listeners see the session already
    ''' updated from the latest reply.
    ''' </summary>
    Public Event OnChange(ByVal sender As Object, ByVal e As EventArgs)

    Private mdomClientInfo As System.Xml.XmlDocument
    Private mobjSPFClientWinUI As SPFWindowsClient
    Private mblnIsDisposing As Boolean = False
    Private mobjFormPurposes As SPF.Client.Schema.Collection.IObjectDictionary

    Private mobjFileTypes As SPF.Client.Schema.Collection.ISPFFileTypeDictionary

    ''' <summary>
    ''' False while the constructor's first Refresh and DoChange run, and set to True only after
    ''' that first load succeeds.
    ''' </summary>
    Protected mblnInitialized As Boolean = False

#End Region

#Region " Constructor "

    Public Sub New(ByRef pobjSPFClientWinUI As SPFWindowsClient)
        Me.mobjSPFClientWinUI = pobjSPFClientWinUI
        ' If this first Refresh throws, the session is closed and the exception leaves the
        ' constructor, so no instance is returned.
        Me.Refresh()
        Me.mblnInitialized = True
    End Sub

#End Region

#Region " IDisposable Implementation "
    Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
        ' A second call does nothing. OnInvalidate runs before the flag is set, so an override
        ' still sees IsDisposing as False.
        If Not Me.mblnIsDisposing Then
            Call Me.OnInvalidate()
            Me.mblnIsDisposing = True
            Me.mdomClientInfo = Nothing
            ' After this, SPFClientWinUI is Nothing, so Refresh and any FileTypes read that is not
            ' cached have no client to use.
            Me.mobjSPFClientWinUI = Nothing
        End If
    End Sub
#End Region

#Region " Properties "

    Public ReadOnly Property IsDisposing() As Boolean
        Get
            Return Me.mblnIsDisposing
        End Get
    End Property

    Public ReadOnly Property SPFClientWinUI() As SPFWindowsClient
        Get
            Return Me.mobjSPFClientWinUI
        End Get
    End Property

    Public ReadOnly Property ClientInfoDOM() As System.Xml.XmlDocument
        Get
            Return Me.mdomClientInfo
        End Get
    End Property

    Public ReadOnly Property FormPurposes() As SPF.Client.Schema.Collection.IObjectDictionary
        Get
            Return Me.mobjFormPurposes
        End Get
    End Property


    Public ReadOnly Property FileTypes() As SPF.Client.Schema.Collection.ISPFFileTypeDictionary
        Get
            ' Built on first read and cached, so later reads return the same dictionary until
            ' RefreshFileTypes clears it.
            If Me.mobjFileTypes Is Nothing Then
                Dim objNewFileTypes As SPF.Client.Schema.Collection.ISPFFileTypeDictionary = New SPF.Client.Schema.Collection.ISPFFileTypeDictionary(Me.SPFClientWinUI.SPFSession)
                Dim objFileTypes As SPF.Client.Schema.Collection.IObjectDictionary
                objFileTypes = Me.SPFClientWinUI.SPFSession.GetObjectsByName("*", "ISPFFileType")
                Dim objEnumerator As SPF.Client.Schema.Collection.IObjectEnumerator
                objEnumerator = objFileTypes.GetEnumerator
                While objEnumerator.MoveNext
                    ' The name query uses the wildcard "*" with the type ISPFFileType, and each
                    ' result is kept only if its Interfaces also contain ISPFFileType.
                    If objEnumerator.Value.Interfaces.Contains("ISPFFileType") Then
                        Call objNewFileTypes.Add(objEnumerator.Value)
                    End If
                End While
                ' Assigned only after the loop finishes, so an exception part way through leaves
                ' the cache empty and the next read starts over.
                Me.mobjFileTypes = objNewFileTypes

            End If
            Return Me.mobjFileTypes
        End Get
    End Property

#End Region

#Region " Methods "

    Public Sub Refresh()
        Try

            Dim objRequest As SPF.Client.Administration.ServerRequest
            objRequest = New SPF.Client.Administration.ServerRequest(Me.SPFClientWinUI.SPFSession, "GetClientInfo")
            objRequest.Execute()

            Me.mdomClientInfo = objRequest.Response

            Call Me.DoChange()

        Catch ex As Exception
            ' A failure in the request or in DoChange closes the session before the exception is
            ' rethrown.
            Call Me.SPFClientWinUI.SPFSession.Close()
            Throw
        End Try
    End Sub

    Protected Overridable Sub OnInvalidate()

    End Sub

    Protected Overridable Sub DoChange()

        Me.SPFClientWinUI.SPFSession.InstantiateContainer(Me.mdomClientInfo.SelectSingleNode("/Reply/UserPrefs"))
        Me.mobjFormPurposes = Me.SPFClientWinUI.SPFSession.InstantiateObjects(Me.mdomClientInfo.SelectNodes("/Reply/FormPurposes/*"))
        ' The existing list is replaced only when the reply has at least one child here. An empty
        ' or missing section keeps the previous definitions, and the column set mapping below
        ' follows the same rule.
        If Me.mdomClientInfo.SelectNodes("/Reply/IncludesRelDefs/*").Count > 0 Then
            Me.SPFClientWinUI.SPFSession.IncludesRelDefs.Clear()
            Me.SPFClientWinUI.SPFSession.IncludesRelDefs.AddRange(Me.SPFClientWinUI.SPFSession.InstantiateObjects(Me.mdomClientInfo.SelectNodes("/Reply/IncludesRelDefs/*")))
        End If


        'Store the ClassDef to ColumnSet mapping in the session
        If Me.mdomClientInfo.SelectNodes("/Reply/ClassDefDisplayColSetRels/*").Count > 0 Then
            Me.SPFClientWinUI.SPFSession.ClassDefDisplayColumnSets.Clear()
            Dim ClassDefDisplayColSetRelNode As System.Xml.XmlNode
            For Each ClassDefDisplayColSetRelNode In Me.mdomClientInfo.SelectNodes("/Reply/ClassDefDisplayColSetRels/*")
                ' If a node lacks a K or V attribute, Attributes.Item returns Nothing and reading
                ' Value throws. Refresh then closes the session.
                Dim ClassDefUid As String = ClassDefDisplayColSetRelNode.Attributes.Item("K").Value
                Dim ColumnSetUid As String = ClassDefDisplayColSetRelNode.Attributes.Item("V").Value
                Me.SPFClientWinUI.SPFSession.ClassDefDisplayColumnSets.Add(ClassDefUid, ColumnSetUid)
            Next

        End If

        ' Module access is refreshed and published only when an event aggregator exists. In that
        ' case the list is cleared first, so a reply with no Module elements publishes an empty
        ' list.
        If Not (Me.SPFClientWinUI.EventAggregator Is Nothing) Then
            Me.SPFClientWinUI.SPFSession.AccessibleModules.Clear()
            Dim accessibleModuleNode As System.Xml.XmlElement
            For Each accessibleModuleNode In Me.ClientInfoDOM.SelectNodes("/Reply/AccessibleModules/Module")
                Me.SPFClientWinUI.SPFSession.AccessibleModules.Add(accessibleModuleNode.GetAttribute("ModuleID"))
            Next

            Me.SPFClientWinUI.EventAggregator.GetEvent(Of Pelrenor.SPECP.Client.Infrastructure.Events.SPEModuleAccessChanged).Publish(New Pelrenor.SPECP.Client.Infrastructure.Events.SPEModuleAccessChanged() With {.AccessibleModules = Me.SPFClientWinUI.SPFSession.AccessibleModules.ToList})
        End If

        RaiseEvent OnChange(Me, System.EventArgs.Empty)
    End Sub

    Public Sub RefreshFileTypes()
        ' Only clears the cache. The server is queried again on the next FileTypes read.
        Me.mobjFileTypes = Nothing
    End Sub

#End Region

End Class
End Namespace
