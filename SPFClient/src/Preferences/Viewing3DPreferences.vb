' Loads and saves a user's 3D viewing preferences, kept as the View3D user preference of the
' session. Init fetches that node and hands it to ViewItemInModelSymbologyPreferences for the
' symbology settings. It then reads model-folder (MF) and streamed-data-folder (SDF) entries into
' two dictionaries keyed by host. ModelFolder and StreamedDataFolder read and write only the entry
' for the host fixed at construction, so one stored node can hold different folders for different
' machines. GetNode rebuilds the whole View3D element from this state, and Save hands it to the
' session.
Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports SPF.Client.Administration


Namespace Preferences
    Public Class Viewing3DPreferences
        Private Const View3D_Node As String = "View3D"
        Private Const ModelFolder_Node As String = "MF"
        Private Const StreamedDataFolder_Node As String = "SDF"
        Private Const Host_Attr As String = "h"
        Private Const Value_Attr As String = "v"
        Private mobjSession As SPFSession
        Private mobjViewItemInModelSymbologyPreferences As ViewItemInModelSymbologyPreferences
        ''' <summary>
        ''' Init replaces this with the given host or with LocalHost, so the computer name here is
        ''' only a starting value.
        ''' </summary>
        Private mstrHost As String = My.Computer.Name
        ''' <summary>
        ''' Host keys compare case-insensitively, so "WS01" and "ws01" share one folder entry.
        ''' </summary>
        Private mcolModelFolder As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        Private mcolStreamedDataFolder As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        ''' <summary>
        ''' Passing Nothing as the host, or using the other constructor, keys folders by LocalHost.
        ''' </summary>
        Public Sub New(ByVal pobjSession As SPFSession, ByVal pstrHost As String)
            Init(pobjSession, pstrHost)
        End Sub

        Public Sub New(ByVal pobjSession As SPFSession)
            Init(pobjSession, Nothing)
        End Sub

        Private Sub Init(ByVal pobjSession As SPFSession, ByVal pstrHost As String)
            Dim blnLocal As Boolean
            Dim fnodHost As XmlNode
            If pstrHost Is Nothing Then
                pstrHost = LocalHost()
                blnLocal = True
            Else
                blnLocal = pstrHost = LocalHost()
            End If

            If pobjSession Is Nothing Then
                Throw New Exception("pobjSession Is Nothing")
            End If
            mobjSession = pobjSession
            mstrHost = pstrHost
            ' The symbology object is built from the View3D node even when that node holds no VIMS
            ' element.
            fnodHost = pobjSession.GetUserPreference(View3D_Node)
            mobjViewItemInModelSymbologyPreferences = New ViewItemInModelSymbologyPreferences(pobjSession, fnodHost)
            Dim listOfFolders As XmlNodeList
            ' The ./ path picks only MF elements that are direct children, which is where GetNode
            ' puts them.
            listOfFolders = fnodHost.SelectNodes("./" & ModelFolder_Node)
            If Not listOfFolders Is Nothing Then
                For Each nodFolder As XmlNode In listOfFolders
                    Dim lnodFolder As XmlElement
                    Dim strHost As String
                    Dim strValue As String

                    lnodFolder = CType(nodFolder, XmlElement)
                    strHost = lnodFolder.GetAttribute(Host_Attr)
                    strValue = lnodFolder.GetAttribute(Value_Attr)
                    lnodFolder = Nothing
                    ' Add raises an ArgumentException if two MF elements name the same host,
                    ' ignoring case.
                    mcolModelFolder.Add(strHost, strValue)
                Next
            End If
            ' Streamed-data folders are read the same way, from direct SDF children into their own
            ' dictionary.
            listOfFolders = fnodHost.SelectNodes("./" & StreamedDataFolder_Node)
            If Not listOfFolders Is Nothing Then
                For Each nodFolder As XmlNode In listOfFolders
                    Dim lnodFolder As XmlElement
                    Dim strHost As String
                    Dim strValue As String

                    lnodFolder = CType(nodFolder, XmlElement)
                    strHost = lnodFolder.GetAttribute(Host_Attr)
                    strValue = lnodFolder.GetAttribute(Value_Attr)
                    lnodFolder = Nothing
                    mcolStreamedDataFolder.Add(strHost, strValue)
                Next
            End If
        End Sub


        ''' <summary>
        ''' Reading returns "" when this host has no entry. Writing adds or replaces only this
        ''' host's entry and leaves other hosts' folders untouched.
        ''' </summary>
        Public Property ModelFolder() As String
            Get
                If mcolModelFolder.ContainsKey(mstrHost) Then
                    Return mcolModelFolder(mstrHost)
                Else
                    Return ""
                End If
            End Get
            Set(ByVal value As String)
                If mcolModelFolder.ContainsKey(mstrHost) Then
                    mcolModelFolder(mstrHost) = value
                Else
                    mcolModelFolder.Add(mstrHost, value)
                End If
            End Set
        End Property

        Public Property StreamedDataFolder() As String
            Get
                If mcolStreamedDataFolder.ContainsKey(mstrHost) Then
                    Return mcolStreamedDataFolder(mstrHost)
                Else
                    Return ""
                End If
            End Get
            Set(ByVal value As String)
                If mcolStreamedDataFolder.ContainsKey(mstrHost) Then
                    mcolStreamedDataFolder(mstrHost) = value
                Else
                    mcolStreamedDataFolder.Add(mstrHost, value)
                End If
            End Set
        End Property

        Public ReadOnly Property ViewItemInModelSymbologyPreferences() As ViewItemInModelSymbologyPreferences
            Get
                Return mobjViewItemInModelSymbologyPreferences
            End Get
        End Property


        Private Function LocalHost() As String
            Dim strHostname As String = Nothing
            Dim ipaddrEntry() As Net.IPAddress
            Dim strFirstIP As String

            Try
                strHostname = Net.Dns.GetHostName()
                If Not String.IsNullOrEmpty(strHostname) Then
                    ipaddrEntry = Net.Dns.GetHostAddresses(strHostname)
                    If Not ipaddrEntry Is Nothing AndAlso ipaddrEntry.Length > 0 Then
                        strFirstIP = ipaddrEntry(0).ToString
                        If strFirstIP <> "127.0.0.1" Then
                            Return strFirstIP
                        End If
                    End If
                End If
            Catch ex As Exception
                'Do Nothing, return computer name
                Return My.Computer.Name
            End Try
            Return My.Computer.Name
        End Function

        ''' <summary>
        ''' Children are appended in order: the VIMS element, then one MF per model-folder entry,
        ''' then one SDF per streamed-data entry. Each folder element has h set to the host and v
        ''' set to the folder, which is the shape Init reads back.
        ''' </summary>
        Public Function GetNode() As XmlNode
            Dim fnodMain As XmlNode = Nothing
            Dim fnodView3D As XmlNode
            fnodView3D = mobjSession.SPFConnection.GeneralXMLDocument.CreateElement(View3D_Node)
            If mobjViewItemInModelSymbologyPreferences IsNot Nothing Then
                fnodMain = mobjViewItemInModelSymbologyPreferences.GetNode()
                fnodView3D.AppendChild(fnodMain)
            End If

            For Each nodModelFolder As KeyValuePair(Of String, String) In mcolModelFolder
                ' Creating through fnodView3D.OwnerDocument keeps every child in the same document
                ' as the View3D element, which AppendChild requires.
                fnodMain = fnodView3D.OwnerDocument.CreateElement(ModelFolder_Node)
                With CType(fnodMain, XmlElement)
                    .SetAttribute(Host_Attr, nodModelFolder.Key)
                    .SetAttribute(Value_Attr, nodModelFolder.Value)
                End With
                fnodView3D.AppendChild(fnodMain)
            Next nodModelFolder
            For Each nodModelFolder As KeyValuePair(Of String, String) In mcolStreamedDataFolder
                fnodMain = fnodView3D.OwnerDocument.CreateElement(StreamedDataFolder_Node)
                With CType(fnodMain, XmlElement)
                    .SetAttribute(Host_Attr, nodModelFolder.Key)
                    .SetAttribute(Value_Attr, nodModelFolder.Value)
                End With
                fnodView3D.AppendChild(fnodMain)
            Next nodModelFolder


            Return fnodView3D
        End Function
        ''' <summary>
        ''' GetNode always returns a new element, so the result is True unless UpdateUserPreferences
        ''' throws.
        ''' </summary>
        Public Function Save() As Boolean
            Dim blnSuccess As Boolean = False
            Dim fnod3D As XmlNode

            fnod3D = GetNode()
            If Not fnod3D Is Nothing Then
                mobjSession.UpdateUserPreferences(fnod3D)
                blnSuccess = True
            Else

            End If
            Return blnSuccess

        End Function


    End Class
End Namespace
