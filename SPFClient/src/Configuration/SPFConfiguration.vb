Option Explicit On 
Option Strict On

Imports SPF.Client.Schema.Interface
Imports System.Xml
Imports SPF.Client.Administration

Namespace Configuration
''' -----------------------------------------------------------------------------
''' Project : SPF.Client
''' Class : Configuration.SPFConfiguration
''' -----------------------------------------------------------------------------
''' <summary>
''' Represent a create or query configuration . 
''' </summary>
''' -----------------------------------------------------------------------------
Public Class SPFConfiguration
    Implements IHasXmlNode
    Implements System.ICloneable

#Region "Constants"

    ''' <summary>
    ''' Left returns the whole string when asked for more characters than it has. With more levels
    ''' than this string has commas, the Create string gets fewer leading commas than Count - 1.
    ''' </summary>
    Private Const COMMAS As String = ",,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,"

#End Region

#Region "Public Definitions"

    ''' <summary>Defines the type of configuration.</summary>
    Public Enum SPFConfigurationType
        Query
        Create
    End Enum

#End Region

#Region "Events"

    ''' <exclude/>
    Public Event Changed(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <exclude/>
    Protected Friend Sub OnChange()

        RaiseEvent Changed(Me, EventArgs.Empty)

    End Sub

#End Region

#Region "Private/Shared/Module variables"

    Private mobjSPFSession As SPFSession

    Private mcolLevels As SPFConfigurationLevelCollection

    Private mtypConfigType As SPFConfiguration.SPFConfigurationType

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Returns the <see cref="SPFSession">SPFSession</see>.
    ''' </summary>
    Public ReadOnly Property SPFSession() As SPFSession
        Get
            Return mobjSPFSession
        End Get
    End Property

    ''' <summary>
    ''' Returns the <see cref="SPFConfigurationLevelCollection">SPFConfigurationLevelCollection</see>.
    ''' </summary>
    Public ReadOnly Property Levels() As SPFConfigurationLevelCollection
        Get
            Return mcolLevels
        End Get
    End Property

    ''' <summary>
    ''' Returns or sets the <see cref="SPFConfiguration.SPFConfigurationType">SPFConfigurationType</see>.
    ''' </summary>
    Public Property ConfigurationType() As SPFConfiguration.SPFConfigurationType
        Get
            Return mtypConfigType
        End Get
        Set(ByVal Value As SPFConfiguration.SPFConfigurationType)
            mtypConfigType = Value
        End Set
    End Property

    ''' <summary>
    ''' Get a concatenated string of the OBID of all <see cref="SPFConfigurationLevel">SPFConfigurationLevel</see> separated by a comma.
    ''' </summary>
    Public ReadOnly Property ConfigurationString() As String
        Get
            Dim strConfiguration As String = ""
            Dim objConfigLevel As SPFConfigurationLevel

            Select Case ConfigurationType
                ' Create keeps only the last level's OBID at its position. For example, three
                ' levels with a last OBID of X give ",,X,". No levels give "".
                Case SPFConfiguration.SPFConfigurationType.Create

                    If Levels.Count > 0 Then
                        strConfiguration = Microsoft.VisualBasic.Left(SPFConfiguration.COMMAS, Levels.Count - 1) & Levels.Item(Levels.Count - 1).OBID & ","
                    End If

                ' Query lists every OBID, each followed by a comma. For example, levels A, B and C
                ' give "A,B,C,".
                Case SPFConfiguration.SPFConfigurationType.Query

                    For Each objConfigLevel In Levels
                        strConfiguration &= objConfigLevel.OBID & ","
                    Next

            End Select
            Return strConfiguration
        End Get
    End Property

    ''' <summary>
    ''' Get a concatenated string of the display name of all <see cref="SPFConfigurationLevel">SPFConfigurationLevel</see> separated by a comma.
    ''' </summary>
    Public ReadOnly Property ConfigurationDisplay() As String
        Get

            Dim strConfigDisplay As String = ""

            For Each objConfigLevel As SPFConfigurationLevel In Levels
                If strConfigDisplay = "" Then
                    strConfigDisplay = objConfigLevel.Name
                Else
                    strConfigDisplay &= ", " & objConfigLevel.Name
                End If
            Next

            ' With no levels the display text is "Scope Not Set" rather than "".
            If strConfigDisplay = "" Then
                strConfigDisplay = "Scope Not Set"
            End If

            Return strConfigDisplay

        End Get
    End Property

    ''' <summary>
    ''' Get a concatenated string of the display name of all <see cref="SPFConfigurationLevel">SPFConfigurationLevel</see> separated by a comma.
    ''' </summary> 
    Public ReadOnly Property ConfigurationForUser() As String
        Get
            Dim strConfigForUser As String = ""
            Dim objConfigLevel As SPFConfigurationLevel
            For Each objConfigLevel In mcolLevels
                ' Each name is followed by a comma, including the last. No levels give "".
                strConfigForUser &= objConfigLevel.Name & ","
            Next
            Return strConfigForUser
        End Get
    End Property

    ''' <summary>
    ''' Returns true if 'Project' is defined in the last <see cref="SPFConfigurationLevel">SPFConfigurationLevel</see>.
    ''' </summary>
    Public ReadOnly Property HasProject() As Boolean
        Get
            Return Not Levels.Project Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns true if 'Plant' is defined in last <see cref="SPFConfigurationLevel">SPFConfigurationLevel</see>.
    ''' </summary>
    Public ReadOnly Property HasPlant() As Boolean
        Get
            Return Not Levels.Plant Is Nothing
        End Get
    End Property

#End Region

#Region "Construction and Initialization"

    ''' <summary>
    ''' Creates a new instance of an <see cref="SPFConfiguration">SPFConfiguration</see> Create Configuration from XmlElement.
    ''' </summary>
    ''' <param name="pobjSPFSession">Current <see cref="SPFSession">SPFSession</see> object.</param>
    ''' <param name="pnodConfiguration">An <see cref="System.Xml.XmlElement">XmlElement</see> used to populate the <see cref="SPFConfiguration">SPFConfiguration</see>.</param>
    Public Sub New(ByRef pobjSPFSession As SPFSession, ByRef pnodConfiguration As XmlElement)
        MyBase.New()
        'do not set up any configuration levels, the invoker will populate empty collection from sever
        mcolLevels = New SPFConfigurationLevelCollection(Me)
        mobjSPFSession = pobjSPFSession
        SetNode(pnodConfiguration)
    End Sub

    ''' <summary>
    ''' Creates a new instance of an empty <see cref="SPFConfiguration">SPFConfiguration</see> with a <see cref="SPFConfiguration.SPFConfigurationType">SPFConfigurationType</see>.
    ''' </summary>
    ''' <param name="pobjSPFSession">Current <see cref="SPFSession">SPFSession</see> object.</param>
    ''' <param name="ptypConfigType">The <see cref="SPFConfiguration.SPFConfigurationType">SPFConfigurationType</see>.</param>
    Public Sub New(ByRef pobjSPFSession As SPFSession, ByVal ptypConfigType As SPFConfiguration.SPFConfigurationType)
        MyBase.New()


        'do not set up any configuration levels, the invoker will populate empty collection from server
        mcolLevels = New SPFConfigurationLevelCollection(Me)
        mobjSPFSession = pobjSPFSession
        mtypConfigType = ptypConfigType

    End Sub

#End Region

#Region "Implements ICloneable Interface"

    ''' <summary>
    ''' Creates and returns a copy of the current <see cref="SPFConfiguration">SPFConfiguration</see> object.
    ''' </summary>
    ''' <returns>A copy of <see cref="SPFConfiguration">SPFConfiguration</see> object.</returns>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Copying goes through XML, so the clone's levels are rebuilt from nodes and its type
        ' comes from the element name. SetNode does not read IncludeHigherConfiguration.
        Return New SPFConfiguration(SPFSession, CType(GetNode(), XmlElement))
    End Function

#End Region

#Region "Implements IHasXmlNode interface"

    ''' <summary>
    ''' Returns an <see cref="System.Xml.XmlNode">XmlNode</see> containing all the <see cref="SPFConfigurationLevel">SPFConfigurationLevel</see> objects.
    ''' </summary>
    ''' <returns>An <see cref="System.Xml.XmlNode">XmlNode</see> containing all the <see cref="SPFConfigurationLevels">SPFConfigurationLevels</see>.</returns>
    Public Function GetNode() As XmlNode Implements IHasXmlNode.GetNode
        Return GetNode(mtypConfigType)
    End Function

    ''' <summary>
    ''' Returns an <see cref="System.Xml.XmlNode">XmlNode</see> containing all the <see cref="SPFConfigurationLevel">SPFConfigurationLevel</see> objects.
    ''' </summary>
    ''' <param name="pobjConfigType">The <see cref="SPFConfiguration.SPFConfigurationType">SPFConfigurationType</see>.</param>
    ''' <returns>An <see cref="System.Xml.XmlNode">XmlNode</see> containing all the <see cref="SPFConfigurationLevels">SPFConfigurationLevels</see>.</returns>
    Public Function GetNode(ByVal pobjConfigType As SPFConfiguration.SPFConfigurationType) As XmlNode
        Return GetNode(pobjConfigType, False)
    End Function

    ''' <summary>
    ''' Returns an <see cref="System.Xml.XmlNode">XmlNode</see> containing all the <see cref="SPFConfigurationLevel">SPFConfigurationLevel</see> objects.
    ''' </summary>
    ''' <param name="pobjConfigType">The <see cref="SPFConfiguration.SPFConfigurationType">SPFConfigurationType</see>.</param>
    ''' <param name="pblnQueryBySelectedConfigsOnly">Expected pblnQueryBySelectedConfigs only to be true when creating a Create Configuration Point, default value as False.</param>
    ''' <returns>An <see cref="System.Xml.XmlNode">XmlNode</see> containing all the <see cref="SPFConfigurationLevels">SPFConfigurationLevels</see>.</returns>
    Public Function GetNode(ByVal pobjConfigType As SPFConfiguration.SPFConfigurationType, ByVal pblnQueryBySelectedConfigsOnly As Boolean) As XmlNode
        Dim nodConfigRoot As XmlElement = Nothing
        Dim objConfigLevel As SPFConfigurationLevel

        Select Case pobjConfigType
            Case SPFConfiguration.SPFConfigurationType.Query
                nodConfigRoot = SPFSession.SPFConnection.GeneralXMLDocument.CreateElement("ConfigurationQuery")
                ' The attribute is the negation of the flag. The default of False writes "True".
                nodConfigRoot.SetAttribute("IncludeHigherConfiguration", (Not pblnQueryBySelectedConfigsOnly).ToString)
            Case SPFConfiguration.SPFConfigurationType.Create
                nodConfigRoot = SPFSession.SPFConnection.GeneralXMLDocument.CreateElement("ConfigurationCreate")
        End Select

        For Each objConfigLevel In Levels
            ' Level nodes are deep-copied into the connection's shared document, so the returned
            ' element belongs to that document.
            nodConfigRoot.AppendChild(nodConfigRoot.OwnerDocument.ImportNode(objConfigLevel.GetNode(), True))
        Next

        Return nodConfigRoot

    End Function

#End Region

#Region "Object Node manipulation"

    ''' <exclude/>
    Public Function GetObjectNode() As XmlNode
        If Levels.Count > 0 Then
            ' With no levels this returns Nothing, whereas GetObject falls back to the session's
            ' top configuration.
            Return Levels.Item(Levels.Count - 1).ConfigItem.GetObjectNode
        Else
            Return Nothing
        End If
    End Function

    ''' <exclude/>
    Public Function GetObject() As IObject
        If Levels.Count > 0 Then
            Return Levels.Item(Levels.Count - 1).ConfigItem
        Else
            Return mobjSPFSession.ConfigurationTop
        End If
    End Function

    ''' <exclude/>
    Public Sub SetNode(ByVal pnodConfiguration As XmlNode)
        Dim nodConfigLevels As XmlElement
        Dim objConfigLevel As SPFConfigurationLevel

        ' Nothing only clears the levels and leaves the type unchanged. An unrecognised element
        ' name also keeps the current type but still loads its Level children.
        If pnodConfiguration Is Nothing = False Then
            Select Case pnodConfiguration.Name
                Case "ConfigurationQuery"
                    mtypConfigType = SPFConfiguration.SPFConfigurationType.Query
                Case "ConfigurationCreate"
                    mtypConfigType = SPFConfiguration.SPFConfigurationType.Create
                Case Else
            End Select

            'Clear existing configuration
            Levels.Clear()

            ' Only direct children named Level are read. They are added in document order, which
            ' the Create string depends on.
            For Each nodConfigLevels In pnodConfiguration.SelectNodes("Level")
                objConfigLevel = New SPFConfigurationLevel(nodConfigLevels, SPFSession)
                Levels.Add(objConfigLevel)
            Next
        Else
            Levels.Clear()
        End If

    End Sub

#End Region


End Class
End Namespace
