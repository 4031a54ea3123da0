' Holds the symbology used when items are shown in a model: colour, line weight, style and render
' mode for the selected items, plus the same four and a display flag for all other items. The
' constructor fills these from the first VIMS element under a given View3D node. GetNode writes
' them back as a new VIMS element with the same short attribute names, so a node produced by
' GetNode can be passed back in to restore the values.
Imports System
Imports System.Xml
Imports System.Drawing
Imports SPF.Client.Administration
Namespace Preferences
    Public Class ViewItemInModelSymbologyPreferences
        Private Const VIMS_Node As String = "VIMS"
        Private mobjSession As SPFSession = Nothing
        ''' <summary>
        ''' Defaults mean "not set": Color.Empty for colours, -1 for weights and "" for styles and
        ''' render modes. OtherItemsDisplay alone defaults to True.
        ''' </summary>
        Private mobjSelectedColor As Color = Color.Empty
        Private mintSelectedWeight As Integer = -1
        Private mstrSelectedStyle As String = ""
        Private mstrSelectedRenderMode As String = ""
        Private mblnOtherDisplay As Boolean = True
        Private mobjOtherColor As Color = Color.Empty
        Private mintOtherWeight As Integer = -1
        Private mstrOtherStyle As String = ""
        Private mstrOtherRenderMode As String = ""
        Public Property SelectedItemsColor() As Color
            Get
                Return mobjSelectedColor
            End Get
            Set(ByVal value As Color)
                mobjSelectedColor = value
            End Set
        End Property


        Public Property SelectedItemsWeight() As Integer
            Get
                Return mintSelectedWeight
            End Get
            Set(ByVal value As Integer)
                mintSelectedWeight = value
            End Set
        End Property


        Public Property SelectedItemsStyle() As String
            Get
                Return mstrSelectedStyle
            End Get
            Set(ByVal value As String)
                mstrSelectedStyle = value
            End Set
        End Property


        Public Property SelectedItemsRenderMode() As String
            Get
                Return mstrSelectedRenderMode
            End Get
            Set(ByVal value As String)
                mstrSelectedRenderMode = value
            End Set
        End Property


        Public Property OtherItemsDisplay() As Boolean
            Get
                Return mblnOtherDisplay
            End Get
            Set(ByVal value As Boolean)
                mblnOtherDisplay = value
            End Set
        End Property

        Public Property OtherItemsColor() As Color
            Get
                Return mobjOtherColor
            End Get
            Set(ByVal value As Color)
                mobjOtherColor = value
            End Set
        End Property


        Public Property OtherItemsWeight() As Integer
            Get
                Return mintOtherWeight
            End Get
            Set(ByVal value As Integer)
                mintOtherWeight = value
            End Set
        End Property


        Public Property OtherItemsStyle() As String
            Get
                Return mstrOtherStyle
            End Get
            Set(ByVal value As String)
                mstrOtherStyle = value
            End Set
        End Property


        Public Property OtherItemsRenderMode() As String
            Get
                Return mstrOtherRenderMode
            End Get
            Set(ByVal value As String)
                mstrOtherRenderMode = value
            End Set
        End Property


        ''' <summary>
        ''' A missing View3D node or a missing VIMS element leaves every property at its default;
        ''' only a null session is rejected.
        ''' </summary>
        Public Sub New(ByVal pobjSession As SPFSession, ByVal lnodView3D As XmlNode)
            Dim fnodViewSettings As XmlNode
            Dim lintD As Integer
            Dim lstrValue As String
            Dim lelePref As XmlElement
            If pobjSession Is Nothing Then
                Throw New Exception("pobjSession Is Nothing")
            End If
            mobjSession = pobjSession
            If Not (lnodView3D Is Nothing) Then
                ' The .// path matches a VIMS element at any depth below the View3D node, and only
                ' the first one found is used.
                fnodViewSettings = lnodView3D.SelectSingleNode(".//" & VIMS_Node)
                If Not (fnodViewSettings Is Nothing) Then

                    lelePref = CType(fnodViewSettings, XmlElement)

                    ' Colours are stored as the signed ARGB integer. For example, "-65536" becomes
                    ' opaque red, and an empty attribute keeps Color.Empty.
                    lstrValue = lelePref.GetAttribute("sc")
                    If Not String.IsNullOrEmpty(lstrValue) Then
                        SelectedItemsColor = Color.FromArgb(CInt(lstrValue))
                    End If
                    lstrValue = lelePref.GetAttribute("sw")
                    If Not String.IsNullOrEmpty(lstrValue) Then
                        SelectedItemsWeight = CInt(lstrValue)
                    End If
                    ' Style and render mode are copied as they are. GetAttribute yields "" for an
                    ' absent attribute, which matches the unset default.
                    SelectedItemsStyle = lelePref.GetAttribute("ss")
                    SelectedItemsRenderMode = lelePref.GetAttribute("srm")

                    ' Any od value above zero turns on display of other items; GetNode writes "1"
                    ' or "0".
                    lintD = CInt(lelePref.GetAttribute("od"))
                    OtherItemsDisplay = lintD > 0
                    lstrValue = lelePref.GetAttribute("oc")
                    If Not String.IsNullOrEmpty(lstrValue) Then
                        OtherItemsColor = Color.FromArgb(CInt(lstrValue))
                    End If
                    lstrValue = lelePref.GetAttribute("ow")
                    If Not String.IsNullOrEmpty(lstrValue) Then
                        OtherItemsWeight = CInt(lstrValue)
                    End If
                    OtherItemsStyle = lelePref.GetAttribute("os")
                    OtherItemsRenderMode = lelePref.GetAttribute("orm")

                    lelePref = Nothing
                End If
            End If
        End Sub


        ''' <summary>
        ''' The element is created from the session connection's GeneralXMLDocument. This lets
        ''' Viewing3DPreferences append it to its own View3D element, which comes from that same
        ''' document.
        ''' </summary>
        Public Function GetNode() As XmlNode
            Dim fnodMain As XmlNode
            Dim felePrefs As XmlElement
            fnodMain = mobjSession.SPFConnection.GeneralXMLDocument.CreateElement(VIMS_Node)
            felePrefs = CType(fnodMain, XmlElement)
            ' An empty colour is written as "" rather than as its ARGB value of 0. Reading it back
            ' then leaves the colour unset instead of producing transparent black.
            If SelectedItemsColor.IsEmpty Then
                felePrefs.SetAttribute("sc", "")
            Else
                felePrefs.SetAttribute("sc", SelectedItemsColor.ToArgb.ToString)
            End If
            ' Weights are written even when unset, as "-1", which the constructor reads back as
            ' -1.
            felePrefs.SetAttribute("sw", SelectedItemsWeight.ToString)
            felePrefs.SetAttribute("ss", SelectedItemsStyle)
            felePrefs.SetAttribute("srm", SelectedItemsRenderMode)
            felePrefs.SetAttribute("od", IIf(OtherItemsDisplay, "1", "0").ToString)
            If OtherItemsColor.IsEmpty Then
                felePrefs.SetAttribute("oc", "")
            Else
                felePrefs.SetAttribute("oc", OtherItemsColor.ToArgb.ToString)
            End If
            felePrefs.SetAttribute("ow", OtherItemsWeight.ToString)
            felePrefs.SetAttribute("os", OtherItemsStyle)
            felePrefs.SetAttribute("orm", OtherItemsRenderMode)
            felePrefs = Nothing
            Return fnodMain
        End Function

    End Class
End Namespace
