Imports System.Xml
Imports SPF.Client.Schema.Model
Namespace Schema.Interface

    '''<summary>
    ''' ISPFRevisionScheme
    '''</summary>
    Public Class ISPFRevisionScheme
        Inherits InterfaceBase

        Public Sub New(pobjParent As ClassBase)
            MyBase.New("ISPFRevisionScheme", pobjParent)
        End Sub

        ''' <summary>
        ''' InitializeProperties
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub OnInitialiseProperties()
            ' The two sequence-type properties are registered as Enum but exposed below as
            ' Strings, through their display strings.
            Me.Properties.Add("SPFMajorSequence", Model.ScopedByTypes.String)
            Me.Properties.Add("SPFMajorSequenceType", Model.ScopedByTypes.Enum)
            Me.Properties.Add("SPFMajorSequencePadChar", Model.ScopedByTypes.String)
            Me.Properties.Add("SPFMinorSequence", Model.ScopedByTypes.String)
            Me.Properties.Add("SPFMinorSequenceType", Model.ScopedByTypes.Enum)
            Me.Properties.Add("SPFMinorSequencePadChar", Model.ScopedByTypes.String)
            Me.Properties.Add("SPFCustomRevision", Model.ScopedByTypes.Boolean)
        End Sub

        ''' <summary>
        ''' Gets the ISPFRevisionScheme.SPFMajorSequence property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFMajorSequence As String
            Get
                Return GetPropertyDisplayString("SPFMajorSequence")
            End Get
            Set(value As String)
                Me.Properties("SPFMajorSequence").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the ISPFRevisionScheme.SPFMajorSequenceType property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFMajorSequenceType As String
            Get
                ' This returns the enum's display text, not its stored value.
                Return GetPropertyDisplayString("SPFMajorSequenceType")
            End Get
            Set(value As String)
                Me.Properties("SPFMajorSequenceType").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the ISPFRevisionScheme.SPFMajorSequencePadChar property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFMajorSequencePadChar As String
            Get
                Return GetPropertyDisplayString("SPFMajorSequencePadChar")
            End Get
            Set(value As String)
                Me.Properties("SPFMajorSequencePadChar").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the ISPFRevisionScheme.SPFMinorSequence property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFMinorSequence As String
            Get
                Return GetPropertyDisplayString("SPFMinorSequence")
            End Get
            Set(value As String)
                Me.Properties("SPFMinorSequence").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the ISPFRevisionScheme.SPFMinorSequenceType property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFMinorSequenceType As String
            Get
                Return GetPropertyDisplayString("SPFMinorSequenceType")
            End Get
            Set(value As String)
                Me.Properties("SPFMinorSequenceType").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the ISPFRevisionScheme.SPFMinorSequencePadChar property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFMinorSequencePadChar As String
            Get
                Return GetPropertyDisplayString("SPFMinorSequencePadChar")
            End Get
            Set(value As String)
                Me.Properties("SPFMinorSequencePadChar").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the ISPFRevisionScheme.SPFCustomRevision property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.Boolean</value>
        ''' <remarks></remarks>
        Public Property SPFCustomRevision As Boolean
            Get
                Return Me.Properties("SPFCustomRevision").ToBoolean
            End Get
            Set(value As Boolean)
                Me.Properties("SPFCustomRevision").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Calculates a new Major and Minor (if requested) for a revision, based on the revision parm of this scheme
        ''' </summary>
        ''' <param name="pobjRevision">The revision to base the new values on</param>
        ''' <param name="pstrCurrMajor">The current major for the revision</param>
        ''' <param name="pstrCurrMinor">The curent minor for the revision</param>
        ''' <param name="pblnMinorOnly">Whether only the minor should be advanced</param>
        ''' <returns>The result of the operation - if successful - contains the new major and minor for the revision.</returns>
        ''' <remarks></remarks>
        Public Function GetNextMajorMinorValues(pobjRevision As IObject, pstrCurrMajor As String, pstrCurrMinor As String, pblnMinorOnly As Boolean) As RevSchemeValues
            ' This stays Nothing when the server reports failures, so callers must test the result
            ' before reading NextMajor or NextMinor.
            Dim lobjNewValues As RevSchemeValues = Nothing
            Dim lobjReq As New Administration.ServerRequest(Me.IObject.SPFSession, "GetNextMajorMinorRev")

            'Here the IObject has been constructed in th code. So dont ask for the Doc4 in that case.
            If pobjRevision.Status = ObjectStatus.Created Then
                lobjReq.AddQueryElement(pobjRevision.GetNode)
            Else
                ' A stored revision is sent as its node under the SPFDocRev class.
                lobjReq.AddQueryElement(pobjRevision.GetObjectNode("SPFDocRev"))
            End If
            ' After the revision comes this scheme's own node, then the current values. MinorOnly
            ' is sent as "True" or "False", the output of Boolean.ToString.
            lobjReq.AddQueryElement(Me.IObject.GetObjectNode)
            lobjReq.AddQueryElement("SPFMajorRevision", pstrCurrMajor)
            lobjReq.AddQueryElement("SPFMinorRevision", pstrCurrMinor)
            lobjReq.AddQueryElement("MinorOnly", pblnMinorOnly.ToString)

            lobjReq.Execute()
            If (Not lobjReq.HasFailures()) Then
                lobjNewValues = New RevSchemeValues(Me, lobjReq.Response)
            End If
            Return lobjNewValues
        End Function

    End Class

    '''<summary>
    ''' The next major and minor values calculated for a revision by a revision scheme
    '''</summary>
    Public Class RevSchemeValues
        ''' <summary>
        ''' Values are held as text exactly as the server returned them. No padding or sequence
        ''' rules of the scheme are applied here.
        ''' </summary>
        Private mstrNextMajor As String
        Private mstrNextMinor As String
        Private mobjRevScheme As ISPFRevisionScheme
        ''' <summary>
        ''' This stays False unless the reply includes a MajorMaxReached element.
        ''' </summary>
        Private mblnMajorMaxReached As Boolean = False

        ''' <summary>
        ''' This leaves NextMajor and NextMinor as Nothing until they are set.
        ''' </summary>
        Public Sub New(pobjRevScheme As ISPFRevisionScheme)
            mobjRevScheme = pobjRevScheme
        End Sub

        Public Sub New(pobjRevScheme As ISPFRevisionScheme, pstrNextMajor As String, pstrNextMinor As String)
            Me.New(pobjRevScheme)
            mstrNextMajor = pstrNextMajor
            mstrNextMinor = pstrNextMinor
        End Sub

        ''' <summary>
        ''' Reads the next major and minor values from the server reply
        ''' </summary>
        ''' <param name="pobjRevScheme">The revision scheme that calculated the values</param>
        ''' <param name="pdomResult">The server reply</param>
        ''' <remarks></remarks>
        Public Sub New(pobjRevScheme As ISPFRevisionScheme, pdomResult As XmlDocument)
            Me.New(pobjRevScheme)
            ' Both SPFMajorRevision and SPFMinorRevision must be present under Reply. If one is
            ' missing, SelectSingleNode returns Nothing and reading InnerText throws.
            mstrNextMajor = pdomResult.SelectSingleNode("//Reply/SPFMajorRevision").InnerText
            mstrNextMinor = pdomResult.SelectSingleNode("//Reply/SPFMinorRevision").InnerText
            If pdomResult.SelectSingleNode("//Reply/MajorMaxReached") IsNot Nothing Then
                ' CBool accepts "True", "False" or numeric text such as "0" or "1". Any other text
                ' throws InvalidCastException.
                mblnMajorMaxReached = CBool(pdomResult.SelectSingleNode("//Reply/MajorMaxReached").InnerText)
            End If
        End Sub

        Public ReadOnly Property RevisionScheme As ISPFRevisionScheme
            Get
                Return mobjRevScheme
            End Get
        End Property

        ''' <summary>
        ''' NextMajor and NextMinor are writable, and nothing here checks new values against the
        ''' scheme.
        ''' </summary>
        Public Property NextMajor As String
            Get
                Return mstrNextMajor
            End Get
            Set(value As String)
                mstrNextMajor = value
            End Set
        End Property

        Public Property NextMinor As String
            Get
                Return mstrNextMinor
            End Get
            Set(value As String)
                mstrNextMinor = value
            End Set
        End Property

        Public Property MajorMaxReached As Boolean
            Get
                Return mblnMajorMaxReached
            End Get
            Set(value As Boolean)
                mblnMajorMaxReached = value
            End Set
        End Property
    End Class
End Namespace
