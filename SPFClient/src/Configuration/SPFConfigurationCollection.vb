' Keeps an ordered list of SPFConfiguration objects for one SPFSession and converts it to and from
' XML. The constructor stores the session and then calls SetNode, which clears the list and builds
' one SPFConfiguration from each ConfigurationQuery child element. GetNode does the reverse: it
' makes a ConfigurationMultiQuery element in the connection's shared GeneralXMLDocument and
' appends each item's own node to it. GetObjectsNode copies object nodes into a separate document,
' but only for configurations that have levels. Only Remove raises Changed; Add and SetNode change
' the list without raising it.
Imports SPF.Client.Administration
Imports System.Xml

Namespace Configuration
    Public Class SPFConfigurationCollection
        Inherits CollectionBase
        Implements IHasXmlNode

#Region "Member variables"
        ''' <summary>
        ''' Raised with Nothing as the event arguments, so handlers must not read e.
        ''' </summary>
        Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)
        Private mobjSPFSession As SPFSession
#End Region

#Region "Create/Destroy"
        Friend Sub New(ByRef pobjSPFSession As SPFSession, ByRef pnodConfigurations As Xml.XmlElement)
            '-------------------------------------------------------------------------------------
            'Purpose Constructor.
            '-------------------------------------------------------------------------------------
            mobjSPFSession = pobjSPFSession
            ' This must come after the session is stored, because SetNode passes mobjSPFSession to
            ' each new SPFConfiguration.
            SetNode(pnodConfigurations)
        End Sub
#End Region

#Region "Public Properties"
        Public ReadOnly Property SPFSession() As SPFSession
            Get
                '-------------------------------------------------------------------------------------
                'Purpose Returns the collection's SPFSession.  This is set upon
                '        creating the collection.
                '-------------------------------------------------------------------------------------
                Return mobjSPFSession
            End Get
        End Property
        ''' <summary>
        ''' The ArrayList behind the collection throws ArgumentOutOfRangeException when the index is
        ''' below 0 or at or past Count.
        ''' </summary>
        Default Public ReadOnly Property Item( _
                        ByVal index As Int32) As SPFConfiguration
            Get
                '-------------------------------------------------------------------------------------
                'Purpose Indexer.  This allows VB to reference items in the collection with
                '        syntax like ArrayName(index)
                '-------------------------------------------------------------------------------------
                Return CType(InnerList(index), SPFConfiguration)
            End Get
        End Property


#End Region

#Region "Public Methods"
        Friend Function Add( _
                        ByRef pobjConfiguration As SPFConfiguration) As Integer
            '-------------------------------------------------------------------------------------
            'Purpose Adds an item to the collection.  Declared Friend so that the collection cannot be
            '        manipulated from outside the assembly.
            '-------------------------------------------------------------------------------------
            Dim lngReturn As Integer

            ' Adding straight to InnerList skips the CollectionBase insert hooks and raises no
            ' Changed event. The return value is the zero-based position of the new item.
            lngReturn = InnerList.Add(pobjConfiguration)
            Return lngReturn
        End Function
        Public Sub Remove( _
                        ByVal pobjConfiguration As SPFConfiguration)
            '-------------------------------------------------------------------------------------
            'Purpose Removes an item from the collection.
            '-------------------------------------------------------------------------------------
            Me.InnerList.Remove(pobjConfiguration)

            ' Changed is raised even when the item was not in the list and nothing was removed.
            RaiseEvent Changed(Me, Nothing)
        End Sub
        ''' <summary>
        ''' Returns -1 when the item is absent.
        ''' </summary>
        Public Function IndexOf( _
                        ByVal pobjConfiguration As SPFConfiguration) As Integer
            '-------------------------------------------------------------------------------------
            'Purpose Finds the index of an item in the collection.
            '-------------------------------------------------------------------------------------
            Return InnerList.IndexOf(pobjConfiguration)
        End Function
        Public Function GetNode() As XmlNode Implements IHasXmlNode.GetNode
            '-------------------------------------------------------------------------------------
            'Purpose Properties / methods for returning and setting the object's XML
            '        representation.  New() parses this XML.
            '-------------------------------------------------------------------------------------
            Dim mnodConfigurations As XmlElement
            Dim mobjConfiguration As SPFConfiguration

            ' The element belongs to the session's shared document. AppendChild throws if a child
            ' node was created in a different document.
            mnodConfigurations = mobjSPFSession.SPFConnection.GeneralXMLDocument.CreateElement("ConfigurationMultiQuery")

            ' An empty collection gives an empty ConfigurationMultiQuery element.
            For Each mobjConfiguration In Me
                mnodConfigurations.AppendChild(mobjConfiguration.GetNode())
            Next
            Return mnodConfigurations
        End Function

        Public Sub SetNode(ByVal pnodConfigurations As XmlNode)

            ' Only direct children named ConfigurationQuery are matched, and they are collected
            ' before the list is cleared.
            Dim mnodConfigurations As IEnumerator = pnodConfigurations.SelectNodes("ConfigurationQuery").GetEnumerator
            ' Clearing first means SetNode replaces the current items instead of adding to them.
            Me.Clear()

            Do While mnodConfigurations.MoveNext

                ' The cast from XmlNode to XmlElement holds because the XPath selects only
                ' elements.
                Dim mnodConfig As XmlElement = mnodConfigurations.Current
                Dim mobjConfig As New SPFConfiguration(mobjSPFSession, mnodConfig)

                Me.Add(mobjConfig)

            Loop

        End Sub

        Public Function GetObjectsNode() As XmlElement


            ' A new standalone document is used, so the result is not tied to the session's
            ' document. ImportNode with True makes a deep copy of each object node into it.
            Dim mobjXMLDoc As New XmlDocument
            Dim mnodObjectsNode As XmlElement
            mnodObjectsNode = mobjXMLDoc.CreateElement("Objects")
            Dim oIEnumerator As IEnumerator = Me.GetEnumerator
            Do While oIEnumerator.MoveNext()
                Dim oSPFConfiguration As SPFConfiguration = oIEnumerator.Current()
                ' Configurations with no levels are skipped. For example, three configurations
                ' with 2, 0 and 1 levels give an Objects element with two children.
                If oSPFConfiguration.Levels.Count > 0 Then
                    mnodObjectsNode.AppendChild(mobjXMLDoc.ImportNode(oSPFConfiguration.GetObjectNode, True))
                End If
            Loop

            Return mnodObjectsNode

        End Function

#End Region

    End Class
End Namespace
