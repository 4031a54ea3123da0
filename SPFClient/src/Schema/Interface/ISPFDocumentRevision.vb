Imports SPF.Client.Administration
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model

Namespace Schema.Interface

    ''' <summary>
    ''' Wraps a document revision object and exposes its stored properties as typed members: the
    ''' revision state and numbers, sign-off comments, two lock/change flags and a Dyn
    ''' status/message pair. Each accessor looks its property up by name in Properties on every
    ''' call, so no values are cached in this class. Sign-off validation and sign-off go through a
    ''' one-item ISPFDocRevisionDictionary built on the owning class's session. Relationship
    ''' navigation walks up to the document master and down to the document versions, with
    ''' GetDocumentVersion building on GetDocumentVersions.
    ''' </summary>
    Public Class ISPFDocumentRevision

        Inherits InterfaceBase

        ''' <summary>
        ''' Does no setup of its own, because every accessor below reads and writes its property by
        ''' name when called.
        ''' </summary>
        Protected Overrides Sub OnInitialiseProperties()
        End Sub

        Public Sub New(ByVal pobjParent As ClassBase)
            ' The name passed to the base is the same key that
            ' ISPFDocumentVersion.GetDocumentRevision passes to Interfaces.Item to reach this
            ' interface.
            MyBase.New("ISPFDocumentRevision", pobjParent)
        End Sub

        Public Property SPFRevState() As String
            Get
                ' The string getters read through GetPropertyDisplayString, but the setters write
                ' through Properties.Item, so reading and writing take different paths.
                Return Me.GetPropertyDisplayString("SPFRevState")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("SPFRevState").SetValue(Value)
            End Set
        End Property

        Public Property SPFRevMarkupsLocked() As Boolean
            Get
                ' Unlike SPFIsDocVersionCheckedOut in ISPFDocumentVersion, there is no Contains
                ' check here, so the property item is looked up directly.
                Return Me.Properties.Item("SPFRevMarkupsLocked").ToBoolean
            End Get
            Set(ByVal Value As Boolean)
                Me.Properties.Item("SPFRevMarkupsLocked").SetValue(Value)
            End Set
        End Property

        Public Property SPFRevUnderChangeInSameConfig() As Boolean
            Get
                Return Me.Properties.Item("SPFRevUnderChangeInSameConfig").ToBoolean
            End Get
            Set(ByVal Value As Boolean)
                Me.Properties.Item("SPFRevUnderChangeInSameConfig").SetValue(Value)
            End Set
        End Property

        Public Property SPFExternalRevision() As String
            Get
                Return Me.GetPropertyDisplayString("SPFExternalRevision")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("SPFExternalRevision").SetValue(Value)
            End Set
        End Property

        Public Property SPFMajorRevision() As String
            Get
                Return Me.GetPropertyDisplayString("SPFMajorRevision")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("SPFMajorRevision").SetValue(Value)
            End Set
        End Property

        Public Property SPFMinorRevision() As String
            Get
                Return Me.GetPropertyDisplayString("SPFMinorRevision")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("SPFMinorRevision").SetValue(Value)
            End Set
        End Property

        Public Property SPFSignoffComments() As String
            Get
                Return Me.GetPropertyDisplayString("SPFSignoffComments")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("SPFSignoffComments").SetValue(Value)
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
                ' This is the only string getter here that uses GetPropertyStringOrBlank rather
                ' than GetPropertyDisplayString.
                Return Me.GetPropertyStringOrBlank("DynMessage")
            End Get
            Set(ByVal Value As String)
                Me.Properties.Item("DynMessage").SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' Wraps this revision in a one-item revision dictionary, so a single revision is validated
        ''' the same way as a batch.
        ''' </summary>
        Public Function ValidateForSignOff() As IObjectDictionary
            ' A fresh dictionary is built on every call, so nothing is kept between a validation
            ' and a later SignOff.
            Dim objDict As New ISPFDocRevisionDictionary(GetClass.SPFSession)

            objDict.Add(Me)

            ' The caller receives whatever the dictionary's ValidateForSignOff returns, with no
            ' further processing.
            Return objDict.ValidateForSignOff()
        End Function

        ''' <summary>
        ''' Uses the same one-item wrapping for sign-off. pbAllowWorkingRefs is passed to the
        ''' dictionary's SignOff unchanged.
        ''' </summary>
        Public Function SignOff(ByVal pbAllowWorkingRefs As Boolean) As IObjectDictionary
            ' Like ValidateForSignOff, this builds its own dictionary, so the two calls share no
            ' state.
            Dim objDict As New ISPFDocRevisionDictionary(GetClass.SPFSession)

            objDict.Add(Me)

            Return objDict.SignOff(pbAllowWorkingRefs)
        End Function

        Public Overridable Function GetDocumentMaster() As ISPFDocumentMaster
            ' Finds the master from the end-2 side of SPFDocumentRevisions, the reverse of the
            ' master's GetDocumentRevisions. There is no EDG_AllRevisions fallback here, so a
            ' revision linked only that way returns Nothing.
            Dim objDocMasterDict As IObjectDictionary = Me.IObject.GetEnd2Relationships.GetRels("SPFDocumentRevisions", ExpandRelationSource.Client).GetEnd1s

            ' If several masters are related, only the one at index 0 is returned.
            If objDocMasterDict.Count > 0 Then
                Return objDocMasterDict.Item(0).Interfaces.Item("ISPFDocumentMaster")
            Else
                Return Nothing
            End If
        End Function

        Public Overridable Function GetDocumentVersions() As IObjectDictionary

            Dim objDict As IRelDictionary

            ' SPFRevisionVersions is preferred. EDG_LatestVersion is used only when the first
            ' relation yields nothing.
            objDict = Me.IObject.GetEnd1Relationships.GetRels("SPFRevisionVersions", ExpandRelationSource.Client)
            ' For example, with no SPFRevisionVersions links and one EDG_LatestVersion link, the
            ' result holds that single end-2 object. The two relation sets are never merged.
            If objDict.Count = 0 Then
                objDict = Me.IObject.GetEnd1Relationships.GetRels("EDG_LatestVersion", ExpandRelationSource.Client)
            End If
            Return objDict.GetEnd2s
        End Function

        ''' <summary>
        ''' Returns the version at index 0 of GetDocumentVersions, or Nothing when the dictionary is
        ''' empty.
        ''' </summary>
        Public Overridable Function GetDocumentVersion() As ISPFDocumentVersion
            ' GetDocumentVersions is Overridable, so a subclass that overrides it also changes
            ' what this method returns.
            Dim objDocVersDict As IObjectDictionary = GetDocumentVersions()

            If objDocVersDict.Count > 0 Then
                ' When the list holds several versions, the one at index 0 is returned. Its
                ' ISPFDocumentVersion interface is looked up by name.
                Return objDocVersDict.Item(0).Interfaces.Item("ISPFDocumentVersion")
            Else
                Return Nothing
            End If
        End Function
    End Class
End Namespace
