' Base component that binds the attributed properties of a derived settings class to an XML file.
' Open loads the file, or creates one with default nodes, then walks the properties through
' ReadFromXml using the XPath from each ConfigurationAttribute. Save rebuilds the whole document
' from current values through WriteToXml, and Close saves and then closes. A state field gates
' every step, and OnChange autosaves only once loading has finished. Open must run first, since
' Save and Close do nothing while the state is Closed.
Imports System.Configuration
Imports System.Reflection
Imports SPF.Utilities
Imports System.IO
Imports System.Xml
Namespace System.Configuration
''' <summary>
''' Supplies the root path "configuration". HasConfigurationAttribute also searches inherited
''' attributes, so a derived class without its own attribute is rooted here too.
''' </summary>
<ConfigurationAttribute("configuration")> _
Public MustInherit Class ConfigurationBase
    Inherits System.ComponentModel.Component

#Region " Member Variables "

    ''' <summary>
    ''' A relative path, so File.Exists and Save resolve it against the process's current directory
    ''' unless a full path is set.
    ''' </summary>
    Private mstrFilePath As String = "Settings.xml"

    ' Stores the XML document.
    Protected mobjXMLDocument As System.Xml.XmlDocument = Nothing

    ''' <summary>
    ''' Read by OnChange; when False, property changes stay in memory until Save or Close writes
    ''' them.
    ''' </summary>
    Private mblnAutoSave As Boolean = True
    ''' <summary>
    ''' When True, OnSave writes nothing and Open does not save tags it adds, but Open still writes
    ''' a newly created default file.
    ''' </summary>
    Private mblnIsReadOnly As Boolean = False
    ''' <summary>
    ''' Starts Closed so the first Open loads the file. Opening marks the span during which
    ''' ReadFromXml is setting properties.
    ''' </summary>
    Private mtypConfigurationState As ConfigurationBase.ConfigurationStates = ConfigurationStates.Closed
    Private mstrWorkingFolder As String = ""

    Public Enum ConfigurationStates
        Closed
        Closing
        Open
        Opening
    End Enum

#End Region

#Region " Constructors "

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)

    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

#End Region

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#Region " Properties "

    <System.ComponentModel.DefaultValue(GetType(String), "Settings.xml")> _
    <System.ComponentModel.Category("Behavour")> _
    Public Overridable Property FilePath() As String
        Get
            Return mstrFilePath
        End Get
        Set(ByVal Value As String)
            mstrFilePath = Value
        End Set
    End Property

    <System.ComponentModel.Description("Saves settings immediately after they are changed")> _
    <System.ComponentModel.DefaultValue(GetType(Boolean), "True")> _
    <System.ComponentModel.Category("Behavour")> _
    Public Property AutoSave() As Boolean
        Get
            Return mblnAutoSave
        End Get
        Set(ByVal Value As Boolean)
            mblnAutoSave = Value
        End Set
    End Property

    <System.ComponentModel.Category("Behavour")> _
    <System.ComponentModel.DefaultValue(GetType(Boolean), "False")> _
    Public Property IsReadOnly() As Boolean
        Get
            Return mblnIsReadOnly
        End Get
        Set(ByVal Value As Boolean)
            mblnIsReadOnly = Value
        End Set
    End Property


    ''' <summary>
    ''' OnSave replaces this document with a new instance, so a reference taken before a save points
    ''' at the discarded document.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Protected Friend ReadOnly Property XMLDocument() As Xml.XmlDocument
        Get
            Return mobjXMLDocument
        End Get
    End Property


    <System.ComponentModel.Browsable(False)> _
    Protected Friend ReadOnly Property State() As ConfigurationBase.ConfigurationStates
        Get
            Return mtypConfigurationState
        End Get
    End Property


    <System.ComponentModel.DefaultValue(GetType(String), "")> _
    <System.ComponentModel.Category("Behavour")> _
    Public Overridable Property WorkingFolder() As String
        Get
            Return mstrWorkingFolder
        End Get
        Set(ByVal Value As String)
            mstrWorkingFolder = Value
        End Set
    End Property

#End Region

#Region " Methods "

    Public Sub Open()

        OnOpen(EventArgs.Empty)

    End Sub

    Public Sub Close()

        OnClose(EventArgs.Empty)

    End Sub


    Public Sub Save()

        OnSave(EventArgs.Empty)

    End Sub

#End Region

#Region " Event Handlers "

    Protected Overridable Sub OnOpen(ByVal e As EventArgs)

        ' An Open call while already Open or Opening is ignored, so repeated calls do not reload.
        If State = ConfigurationStates.Closed Then

            ' Load or create a configuration file.
            If (File.Exists(FilePath) = True) Then
                mobjXMLDocument = New XmlDocument
                Me.XMLDocument.Load(FilePath)

                ' The Browsed node is ensured only for paths not containing "../Settings.xml",
                ' while Exported is ensured for every existing file.
                If Not FilePath.Contains("../Settings.xml") Then
                    'Add the nodes if not already there
                    Dim res = AddTagToSettings("Browsed")
                    'Save only if there were changes, and never over a read-only file
                    If res AndAlso Not IsReadOnly Then mobjXMLDocument.Save(FilePath)
                End If
                Dim result = AddTagToSettings("Exported")

                'Save only if there were changes, and never over a read-only file
                If result AndAlso Not IsReadOnly Then mobjXMLDocument.Save(FilePath)
            Else
                ' Default document: a configuration root holding debug, images, Browsed and
                ' Exported nodes, each with a dir attribute, plus a level attribute on debug. The
                ' directory is created first because XmlDocument.Save fails when it is missing.
                Try
                    'Build the basic Document object and populate with default nodes
                    mobjXMLDocument = New XmlDocument
                    Dim xmlconfig = mobjXMLDocument.CreateElement("configuration")
                    mobjXMLDocument.AppendChild(xmlconfig)

                    Dim xmlTemp = mobjXMLDocument.CreateElement("debug")
                    xmlTemp.SetAttribute("level", "0")
                    xmlTemp.SetAttribute("dir", "..\..\")
                    xmlconfig.AppendChild(xmlTemp)

                    xmlTemp = mobjXMLDocument.CreateElement("images")
                    xmlTemp.SetAttribute("dir", "..\..\Icons")
                    xmlconfig.AppendChild(xmlTemp)

                    xmlTemp = mobjXMLDocument.CreateElement("Browsed")
                    xmlTemp.SetAttribute("dir", "")
                    xmlconfig.AppendChild(xmlTemp)

                    xmlTemp = mobjXMLDocument.CreateElement("Exported")
                    xmlTemp.SetAttribute("dir", "")
                    xmlconfig.AppendChild(xmlTemp)

                    'Create the directory if it does not exist
                    If Not Directory.Exists(New FileInfo(FilePath).DirectoryName) Then
                        Directory.CreateDirectory(New FileInfo(FilePath).DirectoryName)
                    End If

                    'Save the config
                    mobjXMLDocument.Save(FilePath)
                Catch ex As Exception
                    ' Rethrows with the stack intact; the state is still Closed, so Open can be
                    ' called again.
                    Throw
                End Try
            End If
            ' The state is Opening rather than Open while ReadFromXml runs, so any OnChange call
            ' made from property setters during the read does not save a half-loaded
            ' configuration.
            mtypConfigurationState = ConfigurationStates.Opening
            ' Retrieve data from the file.
            Dim strRootXPath As String = ""
            ' The return value is ignored. Without an attribute strRootXPath stays "" and falls
            ' back to "configuration".
            ConfigurationAttribute.HasConfigurationAttribute(Me.GetType(), strRootXPath)
            If strRootXPath = "" Then
                strRootXPath = "configuration"
            End If
            ' The root lookup tries the class's path, then "/configuration", and finally appends a
            ' new configuration element.
            Dim objNode As XmlNode = XMLDocument.SelectSingleNode("/" & strRootXPath)
            If objNode Is Nothing Then
                objNode = XMLDocument.SelectSingleNode("/configuration")
            End If
            If objNode Is Nothing Then
                objNode = XMLDocument.AppendChild(XMLDocument.CreateElement("configuration"))
            End If
            ReadFromXml(Me, objNode)
            mtypConfigurationState = ConfigurationStates.Open
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when it appended the tag, so OnOpen saves only when something changed.
    ''' Presence is tested as a substring of the whole markup, so the name occurring anywhere, even
    ''' in text or attribute values, counts as present. A new element gets an empty dir attribute
    ''' and goes under the document element, which must exist.
    ''' </summary>
    Protected Function AddTagToSettings(ByVal pstrTagToAdd As String) As Boolean
        Dim result As Boolean = False
        Try
            If Not mobjXMLDocument.InnerXml.Contains(pstrTagToAdd) Then
                Dim tag = mobjXMLDocument.CreateElement(pstrTagToAdd)
                tag.SetAttribute("dir", "")
                mobjXMLDocument.DocumentElement.AppendChild(tag)
                result = True
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds a new document from the current property values only. Nodes in the file that no
    ''' property maps to are not written back. A read-only configuration is never written.
    ''' </summary>
    Protected Overridable Sub OnSave(ByVal e As EventArgs)
        If State = ConfigurationStates.Open AndAlso Not IsReadOnly Then

            ' Create a new configuration document.
            mobjXMLDocument = New XmlDocument

            ' Need to find the xpath.
            Dim strXPath As String = ""
            ' Change this because parent classes may have attributes which would overwrite what is in the derived class.
            ConfigurationAttribute.HasConfigurationAttribute(Me.GetType(), strXPath)
            If strXPath = "" Then
                strXPath = "configuration"
            End If

            ' BuildXPathStructure receives the fresh document and the root path, and WriteToXml
            ' fills the node it returns.
            Dim objNode As XmlNode = XmlUtilities.BuildXPathStructure(mobjXMLDocument, strXPath)
            WriteToXml(Me, objNode)

            Dim objFileInfo As FileInfo
            objFileInfo = New FileInfo(Me.FilePath)
            ' Creating the folder first lets a save to a new location succeed.
            If Not objFileInfo.Directory.Exists Then objFileInfo.Directory.Create()

            Me.XMLDocument.Save(FilePath)
        End If
    End Sub

    Protected Overridable Sub OnClose(ByVal e As EventArgs)
        ' Closed is set even when IsReadOnly stops OnSave from writing, so a read-only
        ' configuration still closes.
        If State = ConfigurationStates.Open Then
            OnSave(EventArgs.Empty)
            mtypConfigurationState = ConfigurationStates.Closed
        End If
    End Sub

    Protected Overridable Sub OnChange(ByVal e As EventArgs)
        ' Save changes after each property modification.
        If State = ConfigurationStates.Open AndAlso AutoSave = True Then
            Save()
        End If
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Fills an object from an XML node in two passes. If the object is a list whose item type
    ''' carries a ConfigurationAttribute, the list is rebuilt with one new instance per node that
    ''' path selects, so the item type needs a public parameterless constructor. Each attributed
    ''' property is then read from the node its path selects relative to pobjXMLNode. A missing node
    ''' leaves the property's current value, so defaults set in the derived class survive.
    ''' </summary>
    Private Sub ReadFromXml(ByVal pobjConfigItem As Object, ByVal pobjXMLNode As XmlNode)

        ' See if the configuration item is a collection.
        If TypeOf (pobjConfigItem) Is IList Then
            Dim objList As IList = CType(pobjConfigItem, IList)

            ' Get the type of the list.
            Dim objType As Type = CollectionUtilities.GetItemType(objList)

            Dim strXPath As String = ""
            If ConfigurationAttribute.HasConfigurationAttribute(objType, strXPath) = True Then

                ' Clear the existing list.
                objList.Clear()

                ' Loop through the XML nodes, storing the values in the newly created configuration object.
                For Each objXMLNode As Xml.XmlNode In pobjXMLNode.SelectNodes(strXPath)
                    Dim objNewListItem As Object = Activator.CreateInstance(objType)
                    CType(pobjConfigItem, IList).Add(objNewListItem)       ' New item is added before recursing...
                    ReadFromXml(objNewListItem, objXMLNode)                ' CollectionUtilities.GetItemType() can now work.
                Next
            End If
        End If

        For Each objPropertyInfo As PropertyInfo In pobjConfigItem.GetType().GetProperties()

            Dim strXPath As String = ""
            If ConfigurationAttribute.HasConfigurationAttribute(objPropertyInfo, strXPath) Then
                Dim objXMLNode As Xml.XmlNode = pobjXMLNode.SelectSingleNode(strXPath)
                If objXMLNode IsNot Nothing Then

                    Dim strInnerText As String = ""
                    ' An element supplies its InnerText, and any other node, such as an attribute
                    ' selected with "@name", supplies its Value.
                    If TypeOf (objXMLNode) Is XmlElement Then
                        strInnerText = objXMLNode.InnerText
                    Else
                        strInnerText = objXMLNode.Value
                    End If

                    ' A list-valued property is filled in place through its getter and never
                    ' replaced, so it must already be non-Nothing for its items to load.
                    Dim objResult As Object = objPropertyInfo.GetGetMethod.Invoke(pobjConfigItem, Nothing)

                    If objResult IsNot Nothing Then
                        If TypeOf (objResult) Is IList Then
                            ReadFromXml(objResult, objXMLNode)
                        End If
                    End If

                    ' Value is contained in the XmlNode.
                    If objPropertyInfo.GetGetMethod().ReturnType Is GetType(System.String) Then
                        objPropertyInfo.GetSetMethod().Invoke(pobjConfigItem, New Object() {CType(strInnerText, String)})
                    ElseIf objPropertyInfo.GetGetMethod().ReturnType Is GetType(Integer) Or objPropertyInfo.GetGetMethod().ReturnType Is GetType(Int32) Then
                        objPropertyInfo.GetSetMethod().Invoke(pobjConfigItem, New Object() {Int32.Parse(strInnerText)})
                    ElseIf objPropertyInfo.GetGetMethod().ReturnType Is GetType(Boolean) Or objPropertyInfo.GetGetMethod().ReturnType Is GetType(Boolean) Then
                        objPropertyInfo.GetSetMethod().Invoke(pobjConfigItem, New Object() {Boolean.Parse(strInnerText)})
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' The mirror of ReadFromXml: each attributed property's value is written at its path under
    ''' pobjXMLNode, and the path is built if needed. A Nothing value leaves the node empty. Other
    ''' values are written as ToString text, so Boolean True becomes "True", which Boolean.Parse
    ''' reads back.
    ''' </summary>
    Private Sub WriteToXml(ByVal pobjConfigItem As Object, ByVal pobjXMLNode As XmlNode)

        For Each objPropertyInfo As PropertyInfo In pobjConfigItem.GetType.GetProperties()
            Dim strXPath As String = ""
            If ConfigurationAttribute.HasConfigurationAttribute(objPropertyInfo, strXPath) Then
                Dim objXMLNode As XmlNode = XmlUtilities.BuildXPathStructure(pobjXMLNode, strXPath)
                If objXMLNode IsNot Nothing Then
                    Dim objResult As Object = objPropertyInfo.GetGetMethod.Invoke(pobjConfigItem, Nothing)
                    If objResult IsNot Nothing Then
                        If TypeOf (objResult) Is IList Then
                            WriteToXml(objResult, objXMLNode)
                        ElseIf TypeOf (objXMLNode) Is XmlElement Then
                            CType(objXMLNode, XmlElement).InnerText = objResult.ToString
                        ElseIf TypeOf (objXMLNode) Is XmlAttribute Then
                            CType(objXMLNode, XmlAttribute).Value = objResult.ToString
                        End If
                    End If
                End If
            End If
        Next

        ' Remove all of the old list items.
        If TypeOf (pobjConfigItem) Is IList Then
            Dim objList As IList = CType(pobjConfigItem, IList)

            Dim objEnumerator As IEnumerator = objList.GetEnumerator

            ' Every child of the list's node is removed before items are rewritten, so the XML
            ' holds exactly one element per current item.
            Do While pobjXMLNode.ChildNodes.Count > 0
                pobjXMLNode.RemoveChild(pobjXMLNode.FirstChild)
            Loop

            Do While objEnumerator.MoveNext

                Dim strXPath As String = ""
                ' Each item's element name is its type's ConfigurationAttribute path, or "item"
                ' when it has none. ReadFromXml selects items with that same string, so it must be
                ' a plain element name to round-trip. Items written as "item" are not read back,
                ' because reading needs the attribute on the item type.
                ConfigurationAttribute.HasConfigurationAttribute(objEnumerator.Current.GetType, strXPath)
                If strXPath = "" Then
                    strXPath = "item"
                End If

                ' OwnerDocument is used because pobjXMLNode can be any node of the document being
                ' built.
                Dim objNewNode As XmlNode = pobjXMLNode.AppendChild(pobjXMLNode.OwnerDocument.CreateElement(strXPath))

                WriteToXml(objEnumerator.Current, objNewNode)

            Loop
        End If

    End Sub

#End Region

End Class
End Namespace
