' Holds the client's window and docking preferences, read from one XML element. The constructor
' first passes the element's child nodes to DockingContentCollection, which makes one
' DockingContent per child. PopulateFromXML then copies the element's own attributes into typed
' fields. After that, each setting is reached through a plain read/write property. Setters change
' only the field, and GetOrigNode keeps returning the element that was passed in. Attributes read
' with a bare GetNamedItem(...).Value must be present, while the guarded ones fall back to a
' default when they are missing.
Namespace BaseObjects

    Public Class DockingConfig

#Region " Parameter Declarations "
        Private mintFormatVersion As Integer
        ''' <summary>
        ''' The parser only ever moves these False-initialised flags to True, so a missing or
        ''' non-"TRUE" value keeps them False. DisplayInternalNames is the one exception, since it
        ''' also becomes True when "dion" is absent. The few fields initialised to True are changed
        ''' only by the specific attributes handled at the end of PopulateFromXML.
        ''' </summary>
        Private mblnInsideFill As Boolean = False
        Private mstrInnerMinimum As String
        Private mblnSingleMode As Boolean = False
        Private mblnDockingAllowed As Boolean = False
        Private mblnGroupAllWindows As Boolean = False
        Private mblnExpandIntoNewTab As Boolean = False
        Private mblnQueryIntoNewTab As Boolean = False
        Private mintMainFormTopPos As Integer
        Private mintMainFormLeftPos As Integer
        Private mintMainFormHeight As Integer
        Private mintMainFormWidth As Integer
        Private mblnCascadeRHMenu As Boolean = False
        Private mblnLookAhead As Boolean = False
        Private mblnPopPropGridOnRHMClick As Boolean = False
        Private mobjMenuStyle As Forms.VisualMenuStyle
        Private mblnInboxChecklists As Boolean = False
        Private mobjPicklistItemDisplay As SPF.Client.Administration.SPFSession.PicklistItemDisplayTypes
        Private mobjHyperlinkDestination As Forms.SPFExpandRelType
        Private mblnShowDescriptionInTreeview As Boolean = False
        Private mblnUserInboxConfigurationFiltering As Boolean = False
        Private mblnNoTabs As Boolean = False
        Private mblnDisplayWindowPerConfig As Boolean = False
        Private mblnForceUppercaseinToolbar As Boolean = False
        Private mblnCaseSensitive As Boolean = False
        ''' <summary>
        ''' Nullable so that three states stay distinct: Nothing when "smoqs" is absent, and True or
        ''' False when it is present. Callers can therefore tell "not configured" apart from an
        ''' explicit False.
        ''' </summary>
        Private mblnSuppressMultipleObjectQueryScope As System.Nullable(Of Boolean)
        Private mblnEdgeLookAheadOff As Boolean = False
        Private mblnDestroyWindowsOnConfigChange As Boolean = False
        Private mblnQueryBySelectedConfigsOnly As Boolean = False
        Private mblnDisplayInternalNames As Boolean = False
        Private mblnGUIDisplayInternalNames As Boolean = False
        Private mblnAutoTabToDoLists As Boolean = False
        Private mblnAutoRefreshOnRHMClick As Boolean = True
        Private mblnModelessForms As Boolean = False
        ''' <summary>
        ''' Stays as the empty initial value unless a "scs" attribute exists; its text is stored
        ''' verbatim and is not split or checked here.
        ''' </summary>
        Private mstrSelectedConfigStatuses As String = ""
        ''' <summary>
        ''' The exact element given to the constructor, kept so GetOrigNode can return it; property
        ''' setters never update it.
        ''' </summary>
        Private mnodDockingContent As Xml.XmlNode
        Private mcolDockingContent As DockingContentCollection
        Private mblnMaximizeFileWindow As Boolean = False
        ''' <summary>
        ''' Shortcut settings keep these initial values (enabled, style 0, empty location) when
        ''' their attributes are absent.
        ''' </summary>
        Private mblnShortcutsEnabled As Boolean = True
        Private mintShortcutDisplayStyle As Integer = 0
        Private mstrShortcutLocation As String = ""
        Private mblnAutoRefreshInbox As Boolean = True
        Private mblnPrintWindow As Boolean = False
        Private mblnAlwaysUpdateRef As Boolean = True
#End Region

#Region " Constructors "
        ''' <summary>
        ''' Builds the child collection before reading the element's attributes. If a required
        ''' attribute is missing, the exception leaves the constructor after the children have
        ''' already been parsed, and no DockingConfig is produced. Parsing happens only here; later
        ''' changes to the XML node are not picked up.
        ''' </summary>
        Public Sub New(ByRef pnodDockingContent As Xml.XmlElement)
            mnodDockingContent = pnodDockingContent
            mcolDockingContent = New DockingContentCollection(Me, pnodDockingContent.ChildNodes)
            PopulateFromXML(pnodDockingContent)
        End Sub
#End Region

#Region " Populate From Xml "
        ''' <summary>
        ''' Uses three reading styles. Bare GetNamedItem(...).Value for required attributes, which
        ''' throws NullReferenceException when one is missing. An "Is Nothing" guard for optional
        ''' ones, where absence keeps the field's initial value. GetAttribute(...) = "" for optional
        ''' ones where absence and an empty value are treated alike and the Else branch assigns an
        ''' explicit default.
        ''' </summary>
        Private Sub PopulateFromXML(ByRef pnodDockingContent As Xml.XmlElement)
            ' "fv" must be text that CInt can convert, for example "3" gives 3; non-numeric text
            ' raises InvalidCastException.
            mintFormatVersion = CInt(pnodDockingContent.Attributes.GetNamedItem("fv").Value)
            If pnodDockingContent.Attributes.GetNamedItem("fv").Value.ToUpper = "TRUE" Then mblnInsideFill = True
            mstrInnerMinimum = pnodDockingContent.Attributes.GetNamedItem("im").Value
            ' ToUpper makes "true", "True" and "TRUE" equivalent. Any other text, including "1" or
            ' "yes", leaves the flag at its initial False.
            If pnodDockingContent.Attributes.GetNamedItem("sm").Value.ToUpper = "TRUE" Then mblnSingleMode = True
            If pnodDockingContent.Attributes.GetNamedItem("rd").Value.ToUpper = "TRUE" Then mblnDockingAllowed = True
            If pnodDockingContent.Attributes.GetNamedItem("ga").Value.ToUpper = "TRUE" Then mblnGroupAllWindows = True
            If pnodDockingContent.Attributes.GetNamedItem("et").Value.ToUpper = "TRUE" Then mblnExpandIntoNewTab = True
            If pnodDockingContent.Attributes.GetNamedItem("qt").Value.ToUpper = "TRUE" Then mblnQueryIntoNewTab = True
            ' The four main-form position and size attributes are required and must be numeric,
            ' otherwise CInt throws and construction fails.
            mintMainFormTopPos = CInt(pnodDockingContent.Attributes.GetNamedItem("mt").Value)
            mintMainFormLeftPos = CInt(pnodDockingContent.Attributes.GetNamedItem("ml").Value)
            mintMainFormHeight = CInt(pnodDockingContent.Attributes.GetNamedItem("mh").Value)
            mintMainFormWidth = CInt(pnodDockingContent.Attributes.GetNamedItem("mw").Value)
            If pnodDockingContent.Attributes.GetNamedItem("crhm").Value.ToUpper = "TRUE" Then mblnCascadeRHMenu = True
            If pnodDockingContent.Attributes.GetNamedItem("la").Value.ToUpper = "TRUE" Then mblnLookAhead = True
            If pnodDockingContent.Attributes.GetNamedItem("ppg").Value.ToUpper = "TRUE" Then mblnPopPropGridOnRHMClick = True
            If pnodDockingContent.Attributes.GetNamedItem("chk").Value.ToUpper = "TRUE" Then mblnInboxChecklists = True
            ' Enum.Parse with ignoreCase True accepts a member name in any case or a numeric
            ' string. An unknown name raises ArgumentException. The parsed value is converted to
            ' Integer and stored back in the enum-typed field.
            mobjPicklistItemDisplay = CInt([Enum].Parse(GetType(SPF.Client.Administration.SPFSession.PicklistItemDisplayTypes), pnodDockingContent.Attributes.GetNamedItem("pid").Value, True))
            If pnodDockingContent.Attributes.GetNamedItem("sdit").Value.ToUpper = "TRUE" Then mblnShowDescriptionInTreeview = True
            ' Same parsing rule as "pid", applied to the "hd" attribute and the
            ' expand-relationship enum.
            mobjHyperlinkDestination = CInt([Enum].Parse(GetType(SPF.Client.Forms.SPFExpandRelType), pnodDockingContent.Attributes.GetNamedItem("hd").Value, True))
            If pnodDockingContent.Attributes.GetNamedItem("uicf").Value.ToUpper = "TRUE" Then mblnUserInboxConfigurationFiltering = True

            If pnodDockingContent.Attributes.GetNamedItem("nt").Value.ToUpper = "TRUE" Then mblnNoTabs = True
            If pnodDockingContent.Attributes.GetNamedItem("wpc").Value.ToUpper = "TRUE" Then mblnDisplayWindowPerConfig = True
            If pnodDockingContent.Attributes.GetNamedItem("fu").Value.ToUpper = "TRUE" Then mblnForceUppercaseinToolbar = True
            ' From here on, attributes are optional: when GetNamedItem returns Nothing, the field
            ' keeps its initial value instead of throwing.
            If Not pnodDockingContent.Attributes.GetNamedItem("elao") Is Nothing Then
                If pnodDockingContent.Attributes.GetNamedItem("elao").Value.ToUpper = "TRUE" Then mblnEdgeLookAheadOff = True
            End If
            If Not pnodDockingContent.Attributes.GetNamedItem("cs") Is Nothing Then
                If pnodDockingContent.Attributes.GetNamedItem("cs").Value.ToUpper = "TRUE" Then mblnCaseSensitive = True
            End If

            ' Any present value other than "TRUE" (case-insensitive) stores an explicit False.
            ' When the attribute is absent, the field stays Nothing.
            If Not pnodDockingContent.Attributes.GetNamedItem("smoqs") Is Nothing Then
                If pnodDockingContent.Attributes.GetNamedItem("smoqs").Value.ToUpper = "TRUE" Then
                    mblnSuppressMultipleObjectQueryScope = True
                Else
                    mblnSuppressMultipleObjectQueryScope = False
                End If
            End If

            If Not pnodDockingContent.Attributes.GetNamedItem("dwc") Is Nothing Then
                If pnodDockingContent.Attributes.GetNamedItem("dwc").Value.ToUpper = "TRUE" Then mblnDestroyWindowsOnConfigChange = True
            End If
            ' XmlElement.GetAttribute returns an empty string for a missing attribute. So this
            ' test treats "qsc" as absent whether it is missing or empty, and the Else branch
            ' restates the False default.
            If Not pnodDockingContent.GetAttribute("qsc").ToString = "" Then
                If pnodDockingContent.Attributes.GetNamedItem("qsc").Value.ToUpper = "TRUE" Then mblnQueryBySelectedConfigsOnly = True
            Else
                mblnQueryBySelectedConfigsOnly = False
            End If

            'CR 34273 Show object names or descriptive text
            If Not pnodDockingContent.GetAttribute("dion").ToString = "" Then
                If pnodDockingContent.Attributes.GetNamedItem("dion").Value.ToUpper = "TRUE" Then mblnDisplayInternalNames = True
            Else
                mblnDisplayInternalNames = True
            End If

            'CR 44252 allow internal names to be substituted with descriptive object names
            If Not pnodDockingContent.GetAttribute("guidion").ToString = "" Then
                If pnodDockingContent.Attributes.GetNamedItem("guidion").Value.ToUpper = "TRUE" Then mblnGUIDisplayInternalNames = True
            Else
                mblnGUIDisplayInternalNames = False
            End If

            'CR33118. Auto expand/collapse TD subdocuments; default TRUE 
            'CR21844 Changed default behaviour back to off-by making the default false. 
            If Not pnodDockingContent.GetAttribute("autab").ToString = "" Then
                If pnodDockingContent.Attributes.GetNamedItem("autab").Value.ToUpper = "TRUE" Then mblnAutoTabToDoLists = True
            Else
                mblnAutoTabToDoLists = False
            End If
            If Not pnodDockingContent.GetAttribute("modeles").ToString = "" Then
                If pnodDockingContent.Attributes.GetNamedItem("modeles").Value.ToUpper = "TRUE" Then mblnModelessForms = True
            Else
                mblnModelessForms = False
            End If
            'End 33118

            'CR19543
            If Not pnodDockingContent.Attributes.GetNamedItem("scs") Is Nothing Then
                ' Stored as the raw attribute text, without trimming or parsing.
                mstrSelectedConfigStatuses = pnodDockingContent.Attributes.GetNamedItem("scs").Value
            End If

            'CR38065
            If Not pnodDockingContent.GetAttribute("arc").ToString = "" Then
                If pnodDockingContent.Attributes.GetNamedItem("arc").Value.ToUpper = "FALSE" Then mblnAutoRefreshOnRHMClick = False
            Else
                mblnAutoRefreshOnRHMClick = True
            End If

            'CR48015
            Dim blnAutoRefreshInbox As Boolean = True
            If Not pnodDockingContent.GetAttribute("rin").ToString = "" Then
                Boolean.TryParse(pnodDockingContent.Attributes.GetNamedItem("rin").Value, blnAutoRefreshInbox)
                mblnAutoRefreshInbox = blnAutoRefreshInbox
            End If
            ' Copies the local in every case, so the outcome follows only the rules noted above
            ' for "rin".
            mblnAutoRefreshInbox = blnAutoRefreshInbox

            If Not pnodDockingContent.GetAttribute("mfw").ToString = "" Then
                If pnodDockingContent.Attributes.GetNamedItem("mfw").Value.ToUpper = "TRUE" Then mblnMaximizeFileWindow = True
            Else
                mblnMaximizeFileWindow = False
            End If

            ' A failed TryParse writes False into the field, so the field is reset to True
            ' afterwards. For example, sen="False" gives False, while sen="yes" or sen="" gives
            ' True.
            If Not pnodDockingContent.Attributes.GetNamedItem("sen") Is Nothing Then
                If Not Boolean.TryParse(pnodDockingContent.Attributes.GetNamedItem("sen").Value, mblnShortcutsEnabled) Then mblnShortcutsEnabled = True
            End If
            If Not pnodDockingContent.Attributes.GetNamedItem("sdst") Is Nothing Then
                ' A failed Integer.TryParse writes 0, and the field is set to 0 again. sdst="2"
                ' gives 2, while sdst="two" gives 0.
                If Not Integer.TryParse(pnodDockingContent.Attributes.GetNamedItem("sdst").Value, mintShortcutDisplayStyle) Then mintShortcutDisplayStyle = 0
            End If
            If Not pnodDockingContent.Attributes.GetNamedItem("sloc") Is Nothing Then
                ' Kept as raw text, without checks; it stays empty when "sloc" is absent.
                mstrShortcutLocation = pnodDockingContent.Attributes.GetNamedItem("sloc").Value
            End If

            If Not pnodDockingContent.Attributes.GetNamedItem("pw") Is Nothing Then
                ' Only a present "TRUE" (any case) enables it; absence or any other value keeps
                ' False.
                If pnodDockingContent.Attributes.GetNamedItem("pw").Value.ToUpper = "TRUE" Then mblnPrintWindow = True
            End If

            If Not pnodDockingContent.Attributes.GetNamedItem("aur") Is Nothing Then
                ' Like "arc", only a present "FALSE" (any case) clears this flag; absence or any
                ' other value leaves it True.
                If pnodDockingContent.Attributes.GetNamedItem("aur").Value.ToUpper = "FALSE" Then mblnAlwaysUpdateRef = False
            End If

        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Replacing the collection does not touch the XML node returned by GetOrigNode, so the two
        ''' can drift apart.
        ''' </summary>
        Public Property DockingContents() As DockingContentCollection
            Get
                Return mcolDockingContent
            End Get
            Set(ByVal Value As DockingContentCollection)
                mcolDockingContent = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns the element captured in the constructor, not a copy rebuilt from the current
        ''' property values.
        ''' </summary>
        Public ReadOnly Property GetOrigNode() As Xml.XmlNode
            Get
                Return mnodDockingContent
            End Get
        End Property
        ''' <summary>
        ''' This and the following properties only read or write their backing field; no property
        ''' validates its value or writes back to the XML.
        ''' </summary>
        Public Property FormatVersion() As Integer
            Get
                Return mintFormatVersion
            End Get
            Set(ByVal Value As Integer)
                mintFormatVersion = Value
            End Set
        End Property
        Public Property InsideFill() As Boolean
            Get
                Return mblnInsideFill
            End Get
            Set(ByVal Value As Boolean)
                mblnInsideFill = Value
            End Set
        End Property
        Public Property InnerMinimum() As String
            Get
                Return mstrInnerMinimum
            End Get
            Set(ByVal Value As String)
                mstrInnerMinimum = Value
            End Set
        End Property
        Public Property SingleMode() As Boolean
            Get
                Return mblnSingleMode
            End Get
            Set(ByVal Value As Boolean)
                mblnSingleMode = Value
            End Set
        End Property
        Public Property NoTabs() As Boolean
            Get
                Return mblnNoTabs
            End Get
            Set(ByVal Value As Boolean)
                mblnNoTabs = Value
            End Set
        End Property
        Public Property DockingAllowed() As Boolean
            Get
                Return mblnDockingAllowed
            End Get
            Set(ByVal Value As Boolean)
                mblnDockingAllowed = Value
            End Set
        End Property
        Public Property GroupAllWindows() As Boolean
            Get
                Return mblnGroupAllWindows
            End Get
            Set(ByVal Value As Boolean)
                mblnGroupAllWindows = Value
            End Set
        End Property
        Public Property ExpandIntoNewTab() As Boolean
            Get
                Return mblnExpandIntoNewTab
            End Get
            Set(ByVal Value As Boolean)
                mblnExpandIntoNewTab = Value
            End Set
        End Property
        Public Property QueryIntoNewTab() As Boolean
            Get
                Return mblnQueryIntoNewTab
            End Get
            Set(ByVal Value As Boolean)
                mblnQueryIntoNewTab = Value
            End Set
        End Property
        Public Property MainFormTopPos() As Integer
            Get
                Return mintMainFormTopPos
            End Get
            Set(ByVal Value As Integer)
                mintMainFormTopPos = Value
            End Set
        End Property
        Public Property MainFormLeftPos() As Integer
            Get
                Return mintMainFormLeftPos
            End Get
            Set(ByVal Value As Integer)
                mintMainFormLeftPos = Value
            End Set
        End Property
        Public Property MainFormHeight() As Integer
            Get
                Return mintMainFormHeight
            End Get
            Set(ByVal Value As Integer)
                mintMainFormHeight = Value
            End Set
        End Property
        Public Property MainFormWidth() As Integer
            Get
                Return mintMainFormWidth
            End Get
            Set(ByVal Value As Integer)
                mintMainFormWidth = Value
            End Set
        End Property
        Public Property CascadeRHMenu() As Boolean
            Get
                Return mblnCascadeRHMenu
            End Get
            Set(ByVal Value As Boolean)
                mblnCascadeRHMenu = Value
            End Set
        End Property

        Public Property LookAhead() As Boolean
            Get
                Return mblnLookAhead
            End Get
            Set(ByVal Value As Boolean)
                mblnLookAhead = Value
            End Set
        End Property
        Public Property PopPropGridOnRHMClick() As Boolean
            Get
                Return mblnPopPropGridOnRHMClick
            End Get
            Set(ByVal Value As Boolean)
                mblnPopPropGridOnRHMClick = Value
            End Set
        End Property
        Public Property MenuStyle() As Forms.VisualMenuStyle
            Get
                Return mobjMenuStyle
            End Get
            Set(ByVal Value As Forms.VisualMenuStyle)
                mobjMenuStyle = Value
            End Set
        End Property
        Public Property InboxChecklists() As Boolean
            Get
                Return mblnInboxChecklists
            End Get
            Set(ByVal Value As Boolean)
                mblnInboxChecklists = Value
            End Set
        End Property
        ''' <summary>
        ''' Holds the value parsed from "pid" at construction; the setter stores any value of the
        ''' enum type without checks.
        ''' </summary>
        Public Property PicklistItemDisplay() As SPF.Client.Administration.SPFSession.PicklistItemDisplayTypes
            Get
                Return mobjPicklistItemDisplay
            End Get
            Set(ByVal Value As SPF.Client.Administration.SPFSession.PicklistItemDisplayTypes)
                mobjPicklistItemDisplay = Value
            End Set
        End Property
        Public Property HyperlinkDestination() As Forms.SPFExpandRelType
            Get
                Return mobjHyperlinkDestination
            End Get
            Set(ByVal Value As Forms.SPFExpandRelType)
                mobjHyperlinkDestination = Value
            End Set
        End Property

        Public Property ShowDescriptionInTreeview() As Boolean
            Get
                Return mblnShowDescriptionInTreeview
            End Get
            Set(ByVal Value As Boolean)
                mblnShowDescriptionInTreeview = Value
            End Set
        End Property
        Public Property UserInboxConfigurationFiltering() As Boolean
            Get
                Return mblnUserInboxConfigurationFiltering
            End Get
            Set(ByVal Value As Boolean)
                mblnUserInboxConfigurationFiltering = Value
            End Set
        End Property
        Public Property DisplayWindowPerConfig() As Boolean
            Get
                Return mblnDisplayWindowPerConfig
            End Get
            Set(ByVal Value As Boolean)
                mblnDisplayWindowPerConfig = Value
            End Set
        End Property
        Public Property DestroyWindowsOnConfigChange() As Boolean
            Get
                Return mblnDestroyWindowsOnConfigChange
            End Get
            Set(ByVal Value As Boolean)
                mblnDestroyWindowsOnConfigChange = Value
            End Set
        End Property
        Public Property ForceUppercaseInToolbar() As Boolean
            Get
                Return mblnForceUppercaseinToolbar
            End Get
            Set(ByVal Value As Boolean)
                mblnForceUppercaseinToolbar = Value
            End Set
        End Property
        Public Property EdgeLookAheadOff() As Boolean
            Get
                Return mblnEdgeLookAheadOff
            End Get
            Set(ByVal Value As Boolean)
                mblnEdgeLookAheadOff = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing when "smoqs" was absent, so callers must handle three states rather than
        ''' a plain Boolean.
        ''' </summary>
        Public Property SuppressMultipleObjectQueryScope() As System.Nullable(Of Boolean)
            Get
                Return mblnSuppressMultipleObjectQueryScope
            End Get
            Set(ByVal Value As System.Nullable(Of Boolean))
                mblnSuppressMultipleObjectQueryScope = Value
            End Set
        End Property

        Public Property CaseSensitive() As Boolean
            Get
                Return mblnCaseSensitive
            End Get
            Set(ByVal Value As Boolean)
                mblnCaseSensitive = Value
            End Set
        End Property
        Public Property QueryBySelectedConfigsOnly() As Boolean
            Get
                Return mblnQueryBySelectedConfigsOnly
            End Get
            Set(ByVal Value As Boolean)
                mblnQueryBySelectedConfigsOnly = Value
            End Set
        End Property
        ''' <summary>
        ''' Reads True by default when "dion" is missing or empty, unlike the other display flags.
        ''' </summary>
        Public Property DisplayInternalNames() As Boolean
            Get
                Return mblnDisplayInternalNames
            End Get
            Set(ByVal Value As Boolean)
                mblnDisplayInternalNames = Value
            End Set
        End Property
        Public Property GUIDisplayInternalNames() As Boolean
            Get
                Return mblnGUIDisplayInternalNames
            End Get
            Set(ByVal Value As Boolean)
                mblnGUIDisplayInternalNames = Value
            End Set
        End Property
        Public Property AutoTabToDoLists() As Boolean
            Get
                Return mblnAutoTabToDoLists
            End Get
            Set(ByVal Value As Boolean)
                mblnAutoTabToDoLists = Value
            End Set
        End Property
        Public Property ModelessForms() As Boolean
            Get
                Return mblnModelessForms
            End Get
            Set(ByVal Value As Boolean)
                mblnModelessForms = Value
            End Set
        End Property
        Public Property SelectedConfigStatuses() As String
            Get
                Return mstrSelectedConfigStatuses
            End Get
            Set(ByVal Value As String)
                mstrSelectedConfigStatuses = Value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to True and is False only when "arc" was explicitly "FALSE".
        ''' </summary>
        Public Property AutoRefreshOnRHMClick() As Boolean
            Get
                Return mblnAutoRefreshOnRHMClick
            End Get
            Set(ByVal Value As Boolean)
                mblnAutoRefreshOnRHMClick = Value
            End Set
        End Property
        ''' <summary>
        ''' Reflects the TryParse rules for "rin": True when the attribute is absent, False for
        ''' "false" or any text that does not parse.
        ''' </summary>
        Public Property AutoRefreshInbox() As Boolean
            Get
                Return mblnAutoRefreshInbox
            End Get
            Set(ByVal Value As Boolean)
                mblnAutoRefreshInbox = Value
            End Set
        End Property
        Public Property MaximizeFileWindow() As Boolean
            Get
                Return mblnMaximizeFileWindow
            End Get
            Set(ByVal Value As Boolean)
                mblnMaximizeFileWindow = Value
            End Set
        End Property

        ''' <summary>
        ''' True unless "sen" parsed as False; unparsable text also yields True.
        ''' </summary>
        Public Property ShortcutsEnabled() As Boolean
            Get
                Return mblnShortcutsEnabled
            End Get
            Set(ByVal Value As Boolean)
                mblnShortcutsEnabled = Value
            End Set
        End Property
        ''' <summary>
        ''' 0 when "sdst" is absent or not an integer; otherwise the parsed number, with no range
        ''' check.
        ''' </summary>
        Public Property ShortcutDisplayStyle() As Integer
            Get
                Return mintShortcutDisplayStyle
            End Get
            Set(ByVal Value As Integer)
                mintShortcutDisplayStyle = Value
            End Set
        End Property
        Public Property ShortcutLocation() As String
            Get
                Return mstrShortcutLocation
            End Get
            Set(ByVal Value As String)
                mstrShortcutLocation = Value
            End Set
        End Property

        Public Property PrintWindow() As Boolean
            Get
                Return mblnPrintWindow
            End Get
            Set(ByVal Value As Boolean)
                mblnPrintWindow = Value
            End Set
        End Property

        ''' <summary>
        ''' Backed by the field read from "aur"; False only when that attribute was explicitly
        ''' "FALSE".
        ''' </summary>
        Public Property AlwaysUpdateReference() As Boolean
            Get
                Return mblnAlwaysUpdateRef
            End Get
            Set(ByVal Value As Boolean)
                mblnAlwaysUpdateRef = Value
            End Set
        End Property
#End Region

    End Class
End Namespace
