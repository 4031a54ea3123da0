Imports System.Xml
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Interface
Imports SPF.Client.Schema.Model
Imports SPF.Client.Configuration
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Utilities

Namespace Schema.Collection
''' <summary>
''' Container-level dictionary. It creates new objects tagged Created, builds Rel, delete and update
''' instruction objects, and loads a container reply (items, Rels, Structures) from XML.
''' </summary>
Public Class ContainerObjectDictionary
   Inherits ObjectDictionary


#Region " Declarations "
    ''' <summary>
    ''' Created on first read of ItemsUnderChange. Remove keeps it in step with this dictionary.
    ''' </summary>
    Private mobjItemsUnderChange As IObjectDictionary
#End Region

#Region " Constructors "
   Public Sub New(ByRef pobjSPFSession As SPFSession)
      MyBase.New(pobjSPFSession)
   End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property ItemsUnderChange As IObjectDictionary
        Get
            If mobjItemsUnderChange Is Nothing Then
                mobjItemsUnderChange = New ObjectDictionary(SPFSession)
            End If
            Return mobjItemsUnderChange
        End Get
    End Property
#End Region
   ''' <summary>
   ''' Removes the object from both this dictionary and ItemsUnderChange, so a removed object is not
   ''' left tracked as under change.
   ''' </summary>
   Public Overrides Sub Remove(ByVal value As IObject)

        MyBase.Remove(value)
        ItemsUnderChange.Remove(value)

   End Sub

    ''' <summary>
    ''' Every CreateObject overload ends here. The session instantiates the element into this
    ''' container, the object is tagged Created, and SetContainerID then applies its domain's
    ''' default container.
    ''' </summary>
    Public Overloads Function CreateObject(ByVal pnodObject As XmlElement) As IObject

        Dim objIObject As IObject

      objIObject = SPFSession.InstantiateObjectIntoContainer(Me, pnodObject)
      objIObject.Status = ObjectStatus.Created

      Return SetContainerID(objIObject, Me.SPFSession)

   End Function

   '''--------------------------------------------------------------------------------
   ''' <summary>
   ''' Create new object and add to the collection
   ''' New object is tagged as Created
   ''' </summary>
   ''' <param name="pstrClassDefinitionUID">Class definition UID</param>
   ''' <returns>Object created</returns>
   '''--------------------------------------------------------------------------------
   Public Overloads Function CreateObject(ByVal pstrClassDefinitionUID As String, ByVal pstrOBID As String, ByVal pstrUID As String,
                                          ByVal pstrName As String, ByVal pstrDescription As String) As IObject

        ' The effective date is the current local time and the termination date is
        ' SPFDate.TerminationDate.
        Return CreateObject(GetXmlElement(SPFSession, pstrClassDefinitionUID, pstrOBID, pstrUID, pstrName, pstrDescription, SPFDate.CreateLocal(Now), SPFDate.TerminationDate))

   End Function

   '''--------------------------------------------------------------------------------
   ''' <summary>
   ''' Create new object and add to the collection
   ''' New object is tagged as Created
   ''' </summary>
   ''' <param name="pstrClassDefinitionUID">Class definition UID</param>
   ''' <returns>Object created</returns>
   '''--------------------------------------------------------------------------------
    Public Overloads Function CreateObject(ByVal pstrClassDefinitionUID As String, ByVal pstrUID As String,
                                           ByVal pstrName As String, ByVal pstrDescription As String) As IObject

      ' A new GUID becomes the OBID, and the caller's UID is kept as given.
      Return CreateObject(pstrClassDefinitionUID, System.Guid.NewGuid.ToString(), pstrUID, pstrName, pstrDescription)

   End Function

   '''--------------------------------------------------------------------------------
   ''' <summary>
   ''' Create new object and add to the collection
   ''' New object is tagged as Created
   ''' </summary>
   ''' <param name="pstrClassDefinitionUID">Class definition UID</param>
   ''' <returns>Object created</returns>
   '''--------------------------------------------------------------------------------
    Public Overloads Function CreateObject(ByVal pstrClassDefinitionUID As String,
                                           ByVal pstrName As String, ByVal pstrDescription As String) As IObject

        ' One GUID serves as both OBID and UID, so objects made through this overload have equal
        ' OBID and UID.
        Dim strId As String = Guid.NewGuid.ToString()

        Return CreateObject(pstrClassDefinitionUID, strId, strId, pstrName, pstrDescription)

    End Function

    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Create new object and add to the collection
    ''' New object is tagged as Created
    ''' </summary>
    ''' <param name="pstrClassDefinitionUID">Class definition UID</param>
    ''' <returns>Object created</returns>
    '''--------------------------------------------------------------------------------
    Public Overloads Function CreateObject(ByVal pstrClassDefinitionUID As String) As IObject

        ' Name and description are empty, and OBID and UID get the same new GUID.
        Return CreateObject(pstrClassDefinitionUID, "", "")

    End Function

   ''' <summary>
   ''' Set the container ID of the created object
   ''' </summary>
   ''' <param name="pobjCreatedObject">Object created to be added to to the collection
   ''' </param>
   ''' <remarks>
   ''' The container ID to be used is retrieved from the DomainDefaultContainers table
   ''' </remarks>
   Public Shared Function SetContainerID(ByVal pobjCreatedObject As IObject, pobjSession As SPFSession) As IObject

      Dim strDomainUID As String
      Dim strContainerID As String

      ' The class definition must map to a domain in ClassDefsWithDomain. A missing or empty
      ' domain raises SPFException 6703 with the class definition UID.
      strDomainUID = CType(pobjSession.ClassDefsWithDomain(pobjCreatedObject.ClassDefinitionUID), String)

      If CObj(strDomainUID) Is Nothing Or strDomainUID = "" Then

         Throw New SPFException(6703, pobjCreatedObject.ClassDefinitionUID)

      Else

         strContainerID = pobjSession.DomainDefaultContainers(strDomainUID)

      End If

      ' When the domain's default container is missing or empty, the object's ContainerID is left
      ' as instantiation set it.
      If Not String.IsNullOrEmpty(strContainerID) Then

         pobjCreatedObject.ContainerID = strContainerID

      End If

      Return pobjCreatedObject

   End Function

   '''--------------------------------------------------------------------------------
   ''' <summary>
   ''' Create new IRel
   ''' </summary>
   ''' <param name="pstrRelDefUID">UID of the relationship</param>
   ''' <param name="pobjEnd1">Interface for end1 of the relationship</param>
   ''' <param name="pobjEnd2">Interface for end2 of the relationship</param>
   ''' <returns>IRel IObject created</returns>
   '''--------------------------------------------------------------------------------
    Public Function CreateRel(ByVal pstrRelDefUID As String,
                              ByVal pobjEnd1 As IObject,
                              ByVal pobjEnd2 As IObject,
                              ByVal pintOrderValue As Integer) As IRel

        ' As with objects, the same GUID is used for UID and OBID.
        Dim strID As String = Guid.NewGuid.ToString()

        Return CreateRel(pstrRelDefUID, pobjEnd1, pobjEnd2, pintOrderValue, strID, strID)

    End Function

   Public Function CreateRel(ByVal pstrRelDefUID As String,
                              ByVal pobjEnd1 As IObject,
                              ByVal pobjEnd2 As IObject,
                              ByVal pintOrderValue As Integer,
                              ByVal pstrUID As String, ByVal pstrOBID As String) As IRel

        Dim objObject As XmlElement
        Dim objIElement As XmlElement
        Dim objIRel As IRel

        ' The Rel starts as class "Rel" with an empty name and description. The IRel child added
        ' below carries both ends.
        objObject = GetXmlElement(SPFSession, "Rel", pstrOBID, pstrUID, "", "", SPFDate.CreateLocal(Now), SPFDate.TerminationDate)

        objIElement = objObject.AppendChild(objObject.OwnerDocument.CreateElement("IRel"))

        objIElement.SetAttribute("DefUID", pstrRelDefUID)
        objIElement.SetAttribute("UID1", pobjEnd1.UID)
        objIElement.SetAttribute("UID2", pobjEnd2.UID)
        objIElement.SetAttribute("DomainUID1", pobjEnd1.DomainUID)
        objIElement.SetAttribute("DomainUID2", pobjEnd2.DomainUID)
        objIElement.SetAttribute("OBID1", pobjEnd1.OBID)
        objIElement.SetAttribute("OBID2", pobjEnd2.OBID)
        ' The attribute is written only for non-zero values, so a caller passing 0 gets no
        ' OrderValue at all.
        If pintOrderValue <> 0 Then objIElement.SetAttribute("OrderValue", pintOrderValue.ToString())

        ' Each end records the def as already expanded, with "+" from end1 and "-" from end2.
        ' These are the same prefixed forms GetRels records after a server expansion.
        pobjEnd1.IObject.ExpandedPathDefs.Add("+" & pstrRelDefUID)
        pobjEnd2.IObject.ExpandedPathDefs.Add("-" & pstrRelDefUID)


      ' The XML must be complete before this call, because instantiation reads the IRel attributes
      ' set above.
      objIRel = CreateObject(objObject).Interfaces("IRel")

      ' This runs after CreateObject has applied the domain default container, so it acts on the
      ' Rel last.
      SetContainerIDForRelationship(SPFSession, objIRel, pobjEnd1, pobjEnd2)

      Return objIRel

   End Function

   Public Function CreateRel(ByVal pstrRelDefUID As String,
                              ByVal pobjEnd1 As IObject,
                              ByVal pobjEnd2 As IObject) As IRel

      Return CreateRel(pstrRelDefUID, pobjEnd1, pobjEnd2, 0)

   End Function

#Region " Delete Instruction Methods "

   ''' <summary>
   ''' The referenced class defaults to "Rel".
   ''' </summary>
   Public Function CreateDeleteInstruction(ByVal pstrUID As String, ByVal pstrDeleteTransition As String) As IObject

      Return CreateDeleteInstruction(pstrUID, pstrDeleteTransition, "Rel")

   End Function

   Public Function CreateDeleteInstruction(ByVal pstrUID As String, ByVal pstrDeleteTransition As String, ByVal pstrRefClass As String) As IObject

      Dim strID As String = Guid.NewGuid.ToString()

      ' The name is "Delete_" plus the target UID, for example UID "A1" gives "Delete_A1".
      Dim objIObject As IObject = CreateObject("DeleteInstruction", strID, strID, "Delete_" & pstrUID, "")

      ' The target is identified by class and UID only, and RefName stays empty.
      Dim objIRefObject As IInterface = objIObject.Interfaces.Add("IRefObject")
      objIRefObject.Properties.Add("RefClass").SetValue(pstrRefClass)
      objIRefObject.Properties.Add("RefUID").SetValue(pstrUID)
      objIRefObject.Properties.Add("RefName").SetValue("")

      ' Only the UID is known here, so the IRefRel reference fields are written empty.
      Dim objIRefRel As IInterface = objIObject.Interfaces.Add("IRefRel")
      objIRefRel.Properties.Add("RefDefUID").SetValue("")
      objIRefRel.Properties.Add("RefUID1").SetValue("")
      objIRefRel.Properties.Add("RefUID2").SetValue("")

      Dim objIInstruction As IInterface = objIObject.Interfaces.Add("IInstruction")
      objIInstruction = objIObject.Interfaces.Add("IDeleteInstruction")
      objIRefRel.Properties.Add("DeleteTransition").SetValue(pstrDeleteTransition)

      Return objIObject

   End Function

   ''' <summary>
   ''' Throws ArgumentException when pobjIRel is Nothing. Unlike the UID overload, this one records
   ''' the Rel's DefUID and end UIDs.
   ''' </summary>
   Public Function CreateDeleteInstruction(ByVal pobjIRel As IRel, ByVal pstrDeleteTransition As String) As IObject

      If pobjIRel Is Nothing Then
         Throw New ArgumentException("Relationship passed in is nothing")
      End If

      Dim strID As String = Guid.NewGuid.ToString()

      Dim objIObject As IObject = CreateObject("DeleteInstruction", strID, strID, "Delete_" & pobjIRel.IObject.UID, "")

      Dim objIRefObject As IInterface = objIObject.Interfaces.Add("IRefObject")
      objIRefObject.Properties.Add("RefClass").SetValue("Rel")
      objIRefObject.Properties.Add("RefUID").SetValue(pobjIRel.IObject.UID)
      objIRefObject.Properties.Add("RefName").SetValue("")

      objIRefObject.Properties.Add("RefDefUID").SetValue(pobjIRel.DefUID)
      objIRefObject.Properties.Add("RefUID1").SetValue(pobjIRel.GetEnd1.UID)
      objIRefObject.Properties.Add("RefUID2").SetValue(pobjIRel.GetEnd2.UID)

      Dim objIRefRel As IInterface = objIObject.Interfaces.Add("IRefRel")

      Dim objIInstruction As IInterface = objIObject.Interfaces.Add("IInstruction")
      objIInstruction = objIObject.Interfaces.Add("IDeleteInstruction")
      objIRefRel.Properties.Add("DeleteTransition").SetValue(pstrDeleteTransition)

      Return objIObject

   End Function


   ''' <summary>
   ''' The property value and interface strings are stored exactly as given and are not parsed here.
   ''' The name is "Update_" plus the target UID.
   ''' </summary>
   Public Function CreateUpdateInstruction(ByVal pstrRefUID As String, ByVal pstrRefClass As String,
                                           ByVal pstrPropValues As String, ByVal pstrAddedIFaces As String,
                                           ByVal pstrRemovedIFaces As String) As IObject


      Dim strID As String = Guid.NewGuid.ToString()

      Dim objIObject As IObject = CreateObject("UpdateInstruction", strID, strID, "Update_" & pstrRefUID, "")

      Dim objIRefObject As IInterface = objIObject.Interfaces.Add("IRefObject")
      objIRefObject.Properties.Add("RefClass").SetValue(pstrRefClass)
      objIRefObject.Properties.Add("RefUID").SetValue(pstrRefUID)
      objIRefObject.Properties.Add("RefName").SetValue("")

      Dim objIPropValue As IInterface = objIObject.Interfaces.Add("IPropValues")
      objIPropValue.Properties.Add("PropValues").SetValue(pstrPropValues)
      objIPropValue.Properties.Add("AddedInterfaces").SetValue(pstrAddedIFaces)

      Dim objIUpdateInstruction As IInterface = objIObject.Interfaces.Add("IUpdateInstruction")
      objIUpdateInstruction.Properties.Add("RemovedInterfaces").SetValue(pstrRemovedIFaces)

      Dim objIInstruction As IInterface = objIObject.Interfaces.Add("IInstruction")

      Return objIObject

   End Function

#End Region

    ''' <summary>
    ''' Returns Nothing for a Nothing node. Otherwise every child of the container node is loaded.
    ''' </summary>
    Public Function InstantiateContainer(ByVal pnodContainer As XmlNode) As ObjectDictionary

        If pnodContainer Is Nothing Then
            Return Nothing
        Else
            Return InstantiateObjects(pnodContainer.ChildNodes())
        End If

    End Function

    Public Function InstantiateObjects(ByVal pnodObjects As XmlNodeList) As ObjectDictionary

        ' Ensure all objects in the container are scoped by the container
        SPFSession.OnEnsureWeHaveScopedByForItems(pnodObjects)
        ' All container items need to be instantiated before the relationships, then we can assume that the objects
        ' exist in the container objectdictionary when attempting to set up the relationships collections
        Dim objNodes As New List(Of XmlElement)
        ' This is a new dictionary holding only what this call loads, and it is the return value.
        Dim objItems As New ObjectDictionary(SPFSession)
        For Each objNode As XmlElement In pnodObjects
            Select Case objNode.Name.ToUpper
                Case "REL"
                    ' pre-test to see if end1 and end2 are both container items
                    Dim strUID As String = GetAttributeValue(objNode.SelectSingleNode("IObject"), "UID")
                    ' The path starts at the document root, so every Rel in the reply is searched.
                    ' A Rel is loaded early only when some other Rel names its UID as an end, so
                    ' it exists before the second pass wires those Rels.
                    Dim strNode As String = "/Reply/Container/Rel/IRel[@UID1='" & strUID & "' or @UID2='" & strUID & "']"
                    Dim lstElements As XmlNodeList = objNode.ParentNode.SelectNodes(strNode)

                    If lstElements.Count > 0 Then objNodes.Add(objNode)
                Case "STRUCTURE"
                    ' this will be handled in a second pass
                Case Else
                    objItems.Add(SPFSession.InstantiateObjectIntoContainer(Me, objNode))
            End Select
        Next

        ' Build a Dictionary of the UIDs to replace to make sure that object relationships maintain the correct link when replacing stubs
        ' This differs a little from how object level requests are handled where the server returns a representation of the desired object
        Dim dctReplace As New Dictionary(Of String, String)
        ' The UID after instantiation can differ from the UID in the XML. dctReplace maps the old
        ' UID to the new one so that Rels ending on it can be rewritten. A repeated old UID makes
        ' Add throw ArgumentException.
        For Each objNode As XmlElement In objNodes
            ' Get the end1 and end2 to then redefine the UID so that they link correctly
            Dim objIObject As XmlNode = objNode.SelectSingleNode("IObject")
            If objIObject Is Nothing Then
                Throw New ArgumentException("IObject interface not found, cannot continue")
            End If
            Dim strOldUID As String = GetAttributeValue(objIObject, "UID")
            Dim objSourceObject As IObject = SPFSession.InstantiateObjectIntoContainer(Me, objNode)
            dctReplace.Add(strOldUID, objSourceObject.UID)
            objItems.Add(objSourceObject)
        Next

        ' Second Pass, setting up relationships inside of the container
        ' Now the export call relies on the container being filled with a Structure and relationships which are inside of the container 
        ' real Rel objects, stubbed Rel objects handling will be handled outwith of this call
        Dim objRelNodes As XmlElement
        ' Runs after all items exist, so Rel ends and structure OBIDs can be resolved.
        For Each objRelNodes In pnodObjects
            Select Case objRelNodes.Name.ToUpper
                Case "REL"
                    Dim objIRel As XmlNode = objRelNodes.SelectSingleNode("IRel")
                    If objIRel Is Nothing Then
                        Throw New ArgumentException("IRel interface not found, cannot continue")
                    End If
                    Dim strEnd1UID As String = GetAttributeValue(objIRel, "UID1")
                    ' End UIDs are rewritten in the XML before the Rel is instantiated, so the new
                    ' Rel points at the replaced UIDs. A missing UID1 or UID2 attribute throws.
                    If dctReplace.ContainsKey(strEnd1UID) Then objIRel.Attributes.GetNamedItem("UID1").Value = dctReplace(strEnd1UID)
                    Dim strEnd2UID As String = GetAttributeValue(objIRel, "UID2")
                    If dctReplace.ContainsKey(strEnd2UID) Then objIRel.Attributes.GetNamedItem("UID2").Value = dctReplace(strEnd2UID)
                    objItems.Add(SPFSession.InstantiateObjectIntoContainer(Me, objRelNodes))
                Case "STRUCTURE"
                    ' The structure holds objItems, the objects loaded by this call.
                    Dim objStructure As New StructuredObjectCollection(objItems, objRelNodes.GetAttribute("ColumnSetUID"))
                    OnInstantiateStructure(objStructure, objRelNodes.SelectNodes("obj"))
                    SetStructure(objStructure)
            End Select
        Next

        Return objItems

    End Function

#Region " Private Methods "

    ''' <summary>
    ''' Gets the value of the given attribute
    ''' </summary>
    ''' <param name="pobjIRel">A reference to an IRel node to search</param>
    ''' <param name="pstrAttributeName">The Attribute value to find</param>
    ''' <returns>The value of the attribute</returns>
    Private Function GetAttributeValue(ByVal pobjIRel As XmlNode, ByVal pstrAttributeName As String) As String
        ' Check the params exist
        If pobjIRel Is Nothing Then Throw New ArgumentException("pobjIRel argument must be supplied")
        ' A missing attribute throws rather than returning an empty string, so absent UIDs stop
        ' the load.
        If String.IsNullOrEmpty(pstrAttributeName) Then Throw New ArgumentException("pstrAttributeName argument must be supplied")
        ' look for the attribute and return its value
        Dim strEnd1UID As String = ""
        If pobjIRel.Attributes.GetNamedItem(pstrAttributeName) IsNot Nothing Then
            strEnd1UID = pobjIRel.Attributes.GetNamedItem(pstrAttributeName).Value
        Else
            Throw New ArgumentException(pstrAttributeName & " argument must be supplied")
        End If
        Return strEnd1UID
    End Function

    ''' <summary>
    ''' Recursive routine to instantiate a structure of objects into a structured object collection
    ''' </summary>
    ''' <param name="pobjStructure">The StructuredObjectCollection to populate</param>
    ''' <param name="pnodStructure">The collection of OBJS node children of the parent node to instantiate</param>
    ''' <remarks>called when instantiating a Structure</remarks>
   Private Sub OnInstantiateStructure(ByVal pobjStructure As StructuredObjectCollection,
                                      ByVal pnodStructure As Xml.XmlNodeList)

      For Each objNodeOBJ As XmlElement In pnodStructure
         ' The OBID is looked up in this container dictionary, so the object must already be
         ' loaded.
         Dim objObject As IObject = Me(QueryTypes.OBID, objNodeOBJ.GetAttribute("obid"))
         Dim objStructuredObject As StructuredObject = pobjStructure.Add(objObject)
         For Each objAttribute As Xml.XmlAttribute In objNodeOBJ.Attributes
            ' Every attribute except obid, compared case-insensitively, becomes a property of the
            ' structured object.
            If objAttribute.Name.ToUpper <> "OBID" Then
               objStructuredObject.Properties.Add(objAttribute.Name, objAttribute.Value)
            End If
         Next
         ' Recursion follows the nesting of obj elements, one level per nested element.
         OnInstantiateStructure(objStructuredObject.Children, objNodeOBJ.SelectNodes("obj"))
      Next

   End Sub

#End Region

End Class
End Namespace
