' Turns XML in the XmlView layout back into data objects, and copies an XElement into an XmlNode.
' ToPPMDTOCollection picks each child element that has an IObject child and hands it to ToPPMDTO,
' which takes the class from the element name and builds a PPMDTORel or PPMDTOObject from the
' IObject UID and OBID. It then copies the attributes of the other child elements in as interface
' properties, reading IRel only on Rel elements. ToPPMDTOObject and ToPPMDTORel wrap ToPPMDTO and
' return Nothing when the result is not of the type they ask for.
Imports Pelrenor.PPM.Common.Model.Interfaces
Imports System.Xml
Imports System.Xml.Linq

Public Module XmlExtensions

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToPPMDTOCollection(ByVal pnodContainer As XmlNode) As IEnumerable(Of IPPMDTOBase)
        If pnodContainer Is Nothing Then
            Throw New ArgumentNullException("Source container cannot be null")
        End If

        Return OnConvertToPPMDTOs(pnodContainer)
    End Function

    Private Function OnConvertToPPMDTOs(pnodSourceContainer As XmlNode) As IEnumerable(Of IPPMDTOBase)
        Dim lcolDTOs As List(Of IPPMDTOBase) = Nothing
        If pnodSourceContainer IsNot Nothing Then
            ' The XPath keeps only element children that contain an IObject element; the list is
            ' created on the first match, so a container without one returns Nothing rather than
            ' an empty list.
            For Each objXmlNode As XmlNode In pnodSourceContainer.SelectNodes("*[./IObject]")
                If lcolDTOs Is Nothing Then
                    lcolDTOs = New List(Of IPPMDTOBase)
                End If
                If objXmlNode IsNot Nothing Then
                    Dim lblnIsDTORel As Boolean = objXmlNode.Name = "Rel"
                    Dim lobjDTOObject As IPPMDTOBase = Nothing
                    If lblnIsDTORel Then
                        lobjDTOObject = objXmlNode.ToPPMDTORel()
                    Else
                        lobjDTOObject = objXmlNode.ToPPMDTOObject()
                    End If

                    lcolDTOs.Add(objXmlNode.ToPPMDTO)

                End If
            Next
        End If

        Return lcolDTOs
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToPPMDTOObject(ByVal pnodDTOObjectXml As XmlNode) As IPPMDTOObject
        Dim lobjDTOObject As IPPMDTOObject = Nothing
        Dim lobjPPMDTO As IPPMDTOBase = pnodDTOObjectXml.ToPPMDTO
        ' PPMDTORel inherits PPMDTOObject, so Rel elements also convert here.
        If lobjPPMDTO IsNot Nothing AndAlso TypeOf lobjPPMDTO Is IPPMDTOObject Then
            lobjDTOObject = CType(lobjPPMDTO, IPPMDTOObject)
        End If

        Return lobjDTOObject
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToPPMDTORel(ByVal pnodDTOObjectXml As XmlNode) As IPPMDTORel
        Dim lobjDTORel As IPPMDTORel = Nothing
        Dim lobjPPMDTO As IPPMDTOBase = pnodDTOObjectXml.ToPPMDTO

        ' Elements not named Rel yield a plain object and so give Nothing here.
        If lobjPPMDTO IsNot Nothing AndAlso TypeOf lobjPPMDTO Is IPPMDTORel Then
            lobjDTORel = CType(lobjPPMDTO, IPPMDTORel)
        End If

        Return lobjDTORel
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Private Function ToPPMDTO(ByVal pnodDTOObjectXml As XmlNode) As IPPMDTOBase
        Dim lobjDTO As IPPMDTOBase = Nothing

        If pnodDTOObjectXml IsNot Nothing Then
            ' The element name becomes the class definition, so <Pump> gives ClassDefUID "Pump",
            ' and only the name "Rel" gives a relationship.
            Dim lstrClassDef As String = pnodDTOObjectXml.Name
            Dim lnodInterfaceObject As XmlNode = pnodDTOObjectXml.SelectSingleNode("IObject")

            Dim lstrOBID As String = Nothing
            ' Missing attributes leave OBID or UID as Nothing; an empty UID then makes the
            ' constructor throw an ArgumentException.
            If lnodInterfaceObject.Attributes("OBID") IsNot Nothing Then
                lstrOBID = lnodInterfaceObject.Attributes("OBID").Value
            End If

            Dim lstrUID As String = Nothing
            If lnodInterfaceObject.Attributes("UID") IsNot Nothing Then
                lstrUID = lnodInterfaceObject.Attributes("UID").Value
            End If

            Dim lblnIsDTORel As Boolean = lstrClassDef = "Rel"
            Dim lblnEmptyOBID As Boolean = String.IsNullOrEmpty(lstrOBID)


            ' E.g. <Rel><IObject UID="R1"/></Rel> has no OBID and becomes PPMDTORel("R1"); adding
            ' OBID="7" selects the two-argument constructor.
            If lblnIsDTORel Then
                If lblnEmptyOBID Then
                    lobjDTO = New PPMDTORel(lstrUID)
                Else
                    lobjDTO = New PPMDTORel(lstrOBID, lstrUID)
                End If
            Else
                If lblnEmptyOBID Then
                    lobjDTO = New PPMDTOObject(lstrUID, lstrClassDef)
                Else
                    lobjDTO = New PPMDTOObject(lstrOBID, lstrUID, lstrClassDef)
                End If
            End If

            For Each lnodInterface As XmlNode In pnodDTOObjectXml.ChildNodes
                ' Non-element child nodes (whitespace, text, comments) are skipped so they do not
                ' become interfaces.
                If lnodInterface.NodeType = XmlNodeType.Element Then
                    Select Case lnodInterface.Name
                        Case "IObject"
                            lobjDTO.AddInterface(lnodInterface.Name)

                            ' The constructor has already stored OBID and UID, so they are
                            ' skipped; other IObject attributes such as Name go into the IObject
                            ' interface.
                            For Each lobjProperty As XmlAttribute In lnodInterface.Attributes
                                Select Case lobjProperty.Name
                                    Case "OBID"
                                        Continue For
                                    Case "UID"
                                        Continue For
                                End Select
                                lobjDTO.AddOrUpdateProperty(lnodInterface.Name, lobjProperty.Name, lobjProperty.Value)
                            Next

                        Case "IRel"
                            'Rel interface attributes.
                            If lblnIsDTORel Then
                                ' For a relationship, UID1, UID2, DefUID and OrderValue also set
                                ' the typed properties, and every IRel attribute is stored as an
                                ' IRel property; an IRel without attributes leaves no interface
                                ' entry.
                                For Each lobjProperty As XmlAttribute In lnodInterface.Attributes
                                    Select Case lobjProperty.Name
                                        Case "UID1"
                                            CType(lobjDTO, IPPMDTORel).UID1 = lobjProperty.Value
                                        Case "UID2"
                                            CType(lobjDTO, IPPMDTORel).UID2 = lobjProperty.Value
                                        Case "DefUID"
                                            CType(lobjDTO, IPPMDTORel).DefUID = lobjProperty.Value
                                        Case "OrderValue"
                                            CType(lobjDTO, IPPMDTORel).OrderValue = lobjProperty.Value
                                    End Select
                                    lobjDTO.AddOrUpdateProperty(lnodInterface.Name, lobjProperty.Name, lobjProperty.Value)
                                Next
                            End If

                        ' Any other element becomes an interface even with no attributes, so it
                        ' comes back out of XmlView as an empty element.
                        Case Else
                            'Add the interface named based on the node name 
                            lobjDTO.AddInterface(lnodInterface.Name)
                            For Each lobjProperty As XmlAttribute In lnodInterface.Attributes
                                lobjDTO.AddOrUpdateProperty(lnodInterface.Name, lobjProperty.Name, lobjProperty.Value)
                            Next
                    End Select
                End If

            Next
        End If

        Return lobjDTO
    End Function

    
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetXmlNode(ByVal element As XElement) As XmlNode
        ' The returned node belongs to a new XmlDocument, not to any document the caller holds;
        ' the reader is disposed after loading even though Return sits inside Using.
        Using xmlRead = element.CreateReader()
            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(xmlRead)
            Return xmlDoc.DocumentElement
        End Using

    End Function

End Module
