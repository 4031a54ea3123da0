Imports System.Xml

#Region " SOURCE LANGUAGE: Visual Basic - COMPONENT TYPE: Framework Class - CLASS NAME: XmlUtilities "
Namespace SPF.Utilities

    ''' <summary>
    ''' Utilities for xml data structure work
    ''' </summary>
    Public Class XmlUtilities

        ''' <summary>
        ''' The attribute name is lowered before lookup, so the attribute must be stored in lower
        ''' case. A missing attribute, a node without attributes or a blank value all yield
        ''' pstrDefault, and no exception escapes.
        ''' </summary>
        Public Shared Function GetXMLAttribute(ByVal pobjNode As XmlNode, ByVal pstrAttribute As String, ByVal pstrDefault As String) As String
            Dim lstrAttribute As String = ""
            Try
                Dim returnItem As XmlNode = pobjNode.Attributes.GetNamedItem(pstrAttribute.ToLower)
                lstrAttribute = returnItem.Value.Trim()
            Catch e As Exception

            Finally
                If lstrAttribute = "" Then
                    lstrAttribute = pstrDefault
                End If
            End Try
            Return lstrAttribute
        End Function

        ''' <summary>
        ''' Works like the overload above, but the name is matched exactly as given.
        ''' </summary>
        Public Shared Function GetXMLAttribute(ByVal pobjNode As XmlNode, ByVal pstrAttribute As String, ByVal pstrDefault As String, ByVal pblnIgnoreCase As Boolean) As String
            Dim lstrAttribute As String = ""
            Try
                Dim returnItem As XmlNode = pobjNode.Attributes.GetNamedItem(pstrAttribute)
                lstrAttribute = returnItem.Value.Trim()
            Catch e As Exception

            Finally
                If lstrAttribute = "" Then
                    lstrAttribute = pstrDefault
                End If
            End Try

            Return lstrAttribute
        End Function


        ''' <summary>
        ''' The copy is made in the same document with cloned attributes and deep-cloned children,
        ''' but it is not inserted into the tree. The original stays in place and the caller must
        ''' swap the two. The new element has no namespace URI.
        ''' </summary>
        Public Shared Sub RenameXMLNode(ByVal pstrNewName As String, ByVal pobjXMLNode As XmlNode, ByRef robjXMLNode As XmlNode)

            Dim objNewAttr As XmlAttribute
            Dim objNewNode As XmlNode

            robjXMLNode = pobjXMLNode.OwnerDocument.CreateElement(pstrNewName)

            If Not (pobjXMLNode.Attributes.Count = 0) Then
                For Each objNewAttr In pobjXMLNode.Attributes
                    robjXMLNode.Attributes.Append(objNewAttr.Clone)
                Next
            End If

            If Not (pobjXMLNode.ChildNodes.Count = 0) Then
                For Each objNewNode In pobjXMLNode.ChildNodes
                    robjXMLNode.AppendChild(objNewNode.CloneNode(True))
                Next
            End If

        End Sub

        ''' <summary>
        ''' Attributes "n" and "d" are required and "dpx" is optional. For example, n="Pump",
        ''' dpx="A", d="Main" gives "Pump, A, Main". Empty parts are left out together with their
        ''' comma.
        ''' </summary>
        Public Shared Sub BuildNodeText(ByVal pnodStdObj As XmlNode, ByRef rstrNodeText As String)
            rstrNodeText = pnodStdObj.Attributes.GetNamedItem("n").Value
            Dim lstrDiscriminator As String
            Try
                lstrDiscriminator = pnodStdObj.Attributes.GetNamedItem("dpx").Value
            Catch ex As Exception
                lstrDiscriminator = ""
            End Try

            If Not lstrDiscriminator = "" Then
                rstrNodeText &= ", " & lstrDiscriminator
            End If

            If Not pnodStdObj.Attributes.GetNamedItem("d").Value = "" Then
                rstrNodeText &= ", " & pnodStdObj.Attributes.GetNamedItem("d").Value
            End If

        End Sub

        ''' <summary>
        ''' Given a starting node and an xpath, produce a structureal equivalent of a portion of the xml
        ''' by traversing to that node, adding subnodes where they don't exist, when they do exist, select those nodes.
        ''' </summary>
        ''' <param name="pobjXmlNode">node to start xpath at</param>
        ''' <param name="pstrXPath">xpath to follow</param>
        ''' <returns>final node traversed</returns>
        Public Shared Function BuildXPathStructure(ByVal pobjXmlNode As XmlNode, ByVal pstrXPath As String) As XmlNode
            Dim lobjXmlDocument As XmlDocument
            Dim lobjNode As XmlNode
            Dim larrXpaths As String()
            Dim lstrXPath As String

            ' A document has no OwnerDocument, so it creates the new nodes itself.
            If TypeOf (pobjXmlNode) Is XmlDocument Then
                lobjXmlDocument = pobjXmlNode
            Else
                lobjXmlDocument = pobjXmlNode.OwnerDocument
            End If

            'begin at the given node
            lobjNode = pobjXmlNode
            ' Each segment is used both as an XPath step and, when missing, as an element name, so
            ' segments must be plain names. A leading "/" would yield an empty first segment.
            larrXpaths = pstrXPath.Split("/"c)

            'traverse across given xpath
            For Each lstrXPath In larrXpaths
                If lstrXPath.StartsWith("@") = False Then
                    'create the required xpath subnode if it doesn't exist
                    If lobjNode.SelectSingleNode(lstrXPath) Is Nothing Then
                        ' Only the first matching child is followed.
                        lobjNode = lobjNode.AppendChild(lobjXmlDocument.CreateElement(lstrXPath))
                    Else
                        lobjNode = lobjNode.SelectSingleNode(lstrXPath)
                    End If
                Else
                    ' An attribute segment appends a new empty attribute, replacing any attribute
                    ' of the same name. It must come last, since the current node has to be an
                    ' element.
                    lobjNode = CType(lobjNode, XmlElement).Attributes.Append(lobjNode.OwnerDocument.CreateAttribute(lstrXPath.Replace("@", "")))
                End If
            Next

            Return lobjNode
        End Function

        ''' <summary>
        ''' neatly add an element to an existing xml document
        ''' </summary>
        ''' <param name="pobjXMLDoc">xml document to use for creation</param>
        ''' <param name="pobjXMLParentNode">xml node to attach to</param>
        ''' <param name="pstrNewElementName">name of element to add</param>
        ''' <param name="pstrNewElementInnerText">value of element to add</param>
        ''' <returns>reference to the element created</returns>
        Public Shared Function AddXMLElement(ByVal pobjXMLDoc As XmlDocument, ByVal pobjXMLParentNode As XmlNode, ByVal pstrNewElementName As String, ByVal pstrNewElementInnerText As String) As XmlElement
            Dim lobjElement As XmlElement

            ' The element comes from pobjXMLDoc, so the parent must belong to that same document.
            lobjElement = pobjXMLDoc.CreateElement(pstrNewElementName)
            lobjElement.InnerText = pstrNewElementInnerText
            pobjXMLParentNode.AppendChild(lobjElement)

            Return lobjElement
        End Function

    End Class

End Namespace
#End Region
