' Describes the saved state of one dockable window, built by DockingContentCollection from a
' single child element of the docking configuration. The constructor is Protected Friend, so only
' code in the same assembly or a subclass can create one. It parses the element's attributes once
' into fields, which plain properties then expose for reading and writing. Nothing is written back
' to the XML.
Namespace BaseObjects

    Public Class DockingContent

#Region " Parameter Declarations "
        Private mstrName As String
        Private mblnVisible As Boolean = False
        Private mblnDocked As Boolean = False
        Private mblnAutoHidden As Boolean = False
        Private mblnCaptionBar As Boolean = False
        Private mblnCloseButton As Boolean = False
        Private mstrDisplaySize As String
        Private mstrDisplayLocation As String
        Private mstrAutoHideSize As String
        Private mstrFloatingSize As String
        Private mstrFullTitle As String
        Private mblnCloseContent As Boolean = False
        Private mstrTypeOfWindow As String
        ''' <summary>
        ''' Initialised to an empty string so that Tag never returns Nothing when the "tag"
        ''' attribute is missing.
        ''' </summary>
        Private mstrTag As String = ""
#End Region

#Region " Constructors "
        ''' <summary>
        ''' Parsing happens only here; an exception from a missing attribute stops creation of the
        ''' object and of the collection being built.
        ''' </summary>
        Protected Friend Sub New(ByRef pnodContent As Xml.XmlElement)
            PopulateFromXML(pnodContent)
        End Sub
#End Region

#Region " Populate From Xml "
        ''' <summary>
        ''' Every attribute except "tag" is required. GetNamedItem returns Nothing for a missing
        ''' one, and reading .Value then throws NullReferenceException.
        ''' </summary>
        Private Sub PopulateFromXML(ByRef pnodContent As Xml.XmlElement)
            mstrName = pnodContent.Attributes.GetNamedItem("nm").Value
            ' Flags use a case-insensitive comparison with "TRUE". Any other text, such as "1" or
            ' "yes", keeps the initial False.
            If pnodContent.Attributes.GetNamedItem("v").Value.ToUpper = "TRUE" Then mblnVisible = True

            If pnodContent.Attributes.GetNamedItem("d").Value.ToUpper = "TRUE" Then mblnDocked = True
            If pnodContent.Attributes.GetNamedItem("ah").Value.ToUpper = "TRUE" Then mblnAutoHidden = True

            If pnodContent.Attributes.GetNamedItem("cap").Value.ToUpper = "TRUE" Then mblnCaptionBar = True

            If pnodContent.Attributes.GetNamedItem("cb").Value.ToUpper = "TRUE" Then mblnCloseButton = True

            ' Sizes, location and title stay as raw attribute strings; any parsing into numbers or
            ' points is left to whoever reads these properties.
            mstrDisplaySize = pnodContent.Attributes.GetNamedItem("ds").Value
            mstrDisplayLocation = pnodContent.Attributes.GetNamedItem("dl").Value
            mstrAutoHideSize = pnodContent.Attributes.GetNamedItem("ahs").Value
            mstrFloatingSize = pnodContent.Attributes.GetNamedItem("fs").Value
            mstrFullTitle = pnodContent.Attributes.GetNamedItem("ft").Value

            If pnodContent.Attributes.GetNamedItem("cc").Value.ToUpper = "TRUE" Then mblnCloseContent = True
            ' The window type is kept as free text, with no check against a list of known types.
            mstrTypeOfWindow = pnodContent.Attributes.GetNamedItem("tp").Value

            ' A missing or empty "tag" leaves the initial empty string; only non-empty text is
            ' copied.
            If pnodContent.Attributes.GetNamedItem("tag") Is Nothing OrElse pnodContent.Attributes.GetNamedItem("tag").Value = "" Then
            Else
                mstrTag = pnodContent.Attributes.GetNamedItem("tag").Value
            End If
        End Sub
#End Region

#Region " Properties "

        Public Property Name() As String
            Get
                Return mstrName
            End Get
            Set(ByVal Value As String)
                mstrName = Value
            End Set
        End Property
        Public Property Visible() As Boolean
            Get
                Return mblnVisible
            End Get
            Set(ByVal Value As Boolean)
                mblnVisible = Value
            End Set
        End Property
        Public Property Docked() As Boolean
            Get
                Return mblnDocked
            End Get
            Set(ByVal Value As Boolean)
                mblnDocked = Value
            End Set
        End Property
        Public Property AutoHidden() As Boolean
            Get
                Return mblnAutoHidden
            End Get
            Set(ByVal Value As Boolean)
                mblnAutoHidden = Value
            End Set
        End Property
        Public Property CaptionBar() As Boolean
            Get
                Return mblnCaptionBar
            End Get
            Set(ByVal Value As Boolean)
                mblnCaptionBar = Value
            End Set
        End Property
        Public Property CloseButton() As Boolean
            Get
                Return mblnCloseButton
            End Get
            Set(ByVal Value As Boolean)
                mblnCloseButton = Value
            End Set
        End Property
        Public Property DisplaySize() As String
            Get
                Return mstrDisplaySize
            End Get
            Set(ByVal Value As String)
                mstrDisplaySize = Value
            End Set
        End Property
        Public Property DisplayLocation() As String
            Get
                Return mstrDisplayLocation
            End Get
            Set(ByVal Value As String)
                mstrDisplayLocation = Value
            End Set
        End Property
        Public Property AutoHideSize() As String
            Get
                Return mstrAutoHideSize
            End Get
            Set(ByVal Value As String)
                mstrAutoHideSize = Value
            End Set
        End Property
        Public Property FloatingSize() As String
            Get
                Return mstrFloatingSize
            End Get
            Set(ByVal Value As String)
                mstrFloatingSize = Value
            End Set
        End Property
        Public Property FullTitle() As String
            Get
                Return mstrFullTitle
            End Get
            Set(ByVal Value As String)
                mstrFullTitle = Value
            End Set
        End Property
        Public Property CloseContent() As Boolean
            Get
                Return mblnCloseContent
            End Get
            Set(ByVal Value As Boolean)
                mblnCloseContent = Value
            End Set
        End Property
        Public Property TypeOfWindow() As String
            Get
                Return mstrTypeOfWindow
            End Get
            Set(ByVal Value As String)
                mstrTypeOfWindow = Value
            End Set
        End Property
        Public Property Tag() As String
            Get
                Return mstrTag
            End Get
            Set(ByVal Value As String)
                mstrTag = Value
            End Set
        End Property
#End Region

    End Class
End Namespace
