Imports System.Xml
Imports SPF.Client.Administration
Imports SPF.Client.Configuration
Imports SPF.Client.Schema.Interface

Namespace Schema
	''' <summary>
    ''' The class contains utilites for working with SPF.
	''' </summary>
	Public Class Utilities

		''' <summary>
		''' Create an XmlElement representing an Object of the given ClassDefinitionUID with the given properties
		''' </summary>
		''' <param name="pstrClassDefinitionUID">The ClassDefinitionID of the desired new object</param>
		''' <param name="pstrOBID">The OBID of the new object</param>
		''' <param name="pstrUID">The IObject.UID of the new object</param>
		''' <param name="pstrName">The new object's IObject.Name</param>
		''' <param name="pstrDescription">The new object's IObject.Description</param>
		''' <remarks>The XmlElement has the proper format for use in Instantiate Xmls.</remarks>
		Public Shared Function GetXmlElement(ByVal pobjSPFSession As SPFSession, ByVal pstrClassDefinitionUID As String, ByVal pstrOBID As String, ByVal pstrUID As String, ByVal pstrName As String, ByVal pstrDescription As String, ByVal pobjCreationDate As SPFDate, ByVal pobjTerminationDate As SPFDate) As XmlElement
			' The element is created by the session's shared document but not appended to it, so
			' the caller decides where it goes. Its tag is the class definition UID, which
			' CreateObjectLocally reads back as pnodObject.Name.
			Dim xelNewObject As XmlElement
			xelNewObject = pobjSPFSession.SPFConnection.GeneralXMLDocument.CreateElement(pstrClassDefinitionUID)
			Dim xelIObject As XmlElement = xelNewObject.AppendChild(xelNewObject.OwnerDocument.CreateElement("IObject"))
            ' Nothing leaves the attribute out, while an empty string writes it empty. The first
            ' CreateRel overload writes Name="", but the seven-argument overload leaves Name out.
            If Not pstrOBID Is Nothing Then xelIObject.SetAttribute("OBID", pstrOBID)
            If Not pstrUID Is Nothing Then xelIObject.SetAttribute("UID", pstrUID)
            If Not pstrName Is Nothing Then xelIObject.SetAttribute("Name", pstrName)
            If Not pstrDescription Is Nothing Then xelIObject.SetAttribute("Description", pstrDescription)
            ' Dates are written in the server's string form, not the local format.
            If Not pobjCreationDate Is Nothing Then xelIObject.SetAttribute("CreationDate", pobjCreationDate.ToServerString)
            If Not pobjTerminationDate Is Nothing Then xelIObject.SetAttribute("TerminationDate", pobjTerminationDate.ToServerString)

			Return xelNewObject
		End Function

		''' <summary>
		''' Instantiates the given XmlElement into the SPF Client Data cache.  Extends to take the XmlElement instead of object type. 
		''' </summary>
		''' <param name="pobjSPFSession">SPFSession object</param>
		''' <param name="pnodObject">Node representing the object to be instantiated</param>
		''' <returns>The instantiated target Schema Object</returns>
		Public Shared Function CreateObject(ByVal pobjSPFSession As SPFSession, ByVal pnodObject As XmlElement) As IObject

			' Status is set only after instantiation, and if the domain check below throws,
			' InstantiateObject has already run.
			Dim objIObject As IObject = pobjSPFSession.InstantiateObject(pnodObject)
			objIObject.Status = Model.ObjectStatus.Created

            ' Every class definition must map to a domain, or SPFException 6703 is raised with the
            ' class UID. Nothing and "" are both rejected.
            Dim strDomain As String = pobjSPFSession.ClassDefsWithDomain(objIObject.ClassDefinitionUID)
            If strDomain Is Nothing Or strDomain = "" Then
                Throw New SPFException(6703, objIObject.ClassDefinitionUID)
            End If
            Dim strDefaultContainerID As String = pobjSPFSession.DomainDefaultContainers(strDomain)
            ' The domain's default container replaces ContainerID only when one is configured;
            ' otherwise the value from instantiation stays.
            If Not String.IsNullOrEmpty(strDefaultContainerID) Then objIObject.ContainerID = strDefaultContainerID

			Return objIObject
		End Function

		''' <summary>
		''' Instantiates an object of the given class definition with given properties into the SPF Client Data cache.
		''' </summary>
		''' <param name="pobjSPFSession">SPFSession object</param>
		''' <param name="pstrClassDefinitionUID">The ClassDefinitionID of the desired new object</param>
		''' <param name="pstrOBID">The OBID of the new object</param>
		''' <param name="pstrUID">The IObject.UID of the new object</param>
		''' <param name="pstrName">The new object's IObject.Name</param>
		''' <param name="pstrDescription">The new object's IObject.Description</param>
		Public Shared Function CreateObject(ByVal pobjSPFSession As SPFSession, ByVal pstrClassDefinitionUID As String, ByVal pstrOBID As String, ByVal pstrUID As String, ByVal pstrName As String, ByVal pstrDescription As String) As IObject
			Dim objClassDef As IClassDef = pobjSPFSession.ClientSchema.Item(pstrClassDefinitionUID)
			' New objects take the current local time as creation date and SPFDate.TerminationDate
			' as termination date.
			Return CreateObject(pobjSPFSession, GetXmlElement(pobjSPFSession, pstrClassDefinitionUID, pstrOBID, pstrUID, pstrName, pstrDescription, SPFDate.CreateLocal(Date.Now), SPFDate.TerminationDate))
		End Function

		''' <summary>
		''' Instantiates an object of the given class definition with the given properties into the SPF Client Data cache.
		''' </summary>
		''' <param name="pstrClassDefinitionUID">The ClassDefinitionID of the desired new object</param>
		''' <param name="pstrUID">The IObject.UID of the new object</param>
		''' <param name="pstrName">The new object's IObject.Name</param>
		''' <param name="pstrDescription">The new object's IObject.Description</param>
		''' <remarks>
		''' Uses Session.ClientSchema, which comes from the configuration of the cached ObjectTypeSelection from PDB at login.
		''' </remarks>
		Public Shared Function CreateObject(ByVal pobjSPFSession As SPFSession, ByVal pstrClassDefinitionUID As String, ByVal pstrUID As String, ByVal pstrName As String, ByVal pstrDescription As String) As IObject
			' Only the OBID is generated here. The UID comes from the caller and may differ from
			' it.
			Return CreateObject(pobjSPFSession, pstrClassDefinitionUID, System.Guid.NewGuid.ToString(), pstrUID, pstrName, pstrDescription)
		End Function

		''' <summary>
		''' Creates a new Schema Object based on the given class definition ID and properties with a system generated UID.
		''' </summary>
		''' <param name="pobjSPFSession">The Client Data Cache where this object will reside.</param>
		''' <param name="pstrClassDefinitionUID">IClassDef.Name of the class definition to be used to instantiate the new object.</param>
		''' <param name="pstrName">IObject.Name </param>
		''' <param name="pstrDescription">IObject.Description</param>
		''' <returns>Instantiated Schema Object</returns>
		Public Shared Function CreateObject(ByVal pobjSPFSession As SPFSession, ByVal pstrClassDefinitionUID As String, ByVal pstrName As String, ByVal pstrDescription As String) As IObject
			' One GUID serves as both OBID and UID, so the two always match for objects made here.
			Dim objGuid As String = Guid.NewGuid.ToString
			Return CreateObject(pobjSPFSession, pstrClassDefinitionUID, objGuid, objGuid, pstrName, pstrDescription)
		End Function

		''' <summary>
		''' Creates a new Schema Object based on the given class definition ID with a system generated UID.
		''' </summary>
		''' <param name="pobjSPFSession">The Client Data Cache where the object will reside.</param>
		''' <param name="pstrClassDefinitionUID">Name attribute from the ClassDef element (e.g. EndUser)</param>
		''' <returns>Instantiated Schema Object</returns>
		Public Shared Function CreateObject(ByVal pobjSPFSession As SPFSession, ByVal pstrClassDefinitionUID As String) As IObject
			' Name and Description are written as empty attributes rather than left out, because
			' "" is not Nothing.
			Return CreateObject(pobjSPFSession, pstrClassDefinitionUID, "", "")
		End Function
		''' <summary>
		''' Creates an XmlElement that is suitable for instantiating a PPM object locally with the given properties
		''' </summary>
		''' <param name="pobjSPFSession">The SPFSession object to which this object will belong</param>
		''' <param name="pnodObject">XmlElement representing the new object to be instantiated</param>
		''' <returns>Newly instantiated IObject that does not reside in the SPF Client Data Cache</returns>
		Public Shared Function CreateObjectLocally(ByVal pobjSPFSession As SPFSession, ByVal pnodObject As XmlElement) As IObject
			Dim objIObject As IObject
			Dim strOBID As String = pnodObject.SelectSingleNode("IObject/@OBID").Value

			' Unlike CreateObject, this neither marks the object Created nor assigns a container.
			' Its properties come from Refresh using the create configuration.
			objIObject = (New Model.ClassDefault(pobjSPFSession, pnodObject.Name)).IObject
			objIObject.Refresh(pnodObject, pobjSPFSession.ConfigurationCreate)
	
			Return objIObject
		End Function

		''' <summary>
		''' Creates an IObject that is suitable for instantiating a PPM object locally with the given properties.
		''' </summary>
		''' <param name="pobjSPFSession">The SPFSession object to which this object will belong</param>
		''' <param name="pstrClassDefinitionUID">The ClassDefinitionID of the desired new object</param>
		''' <param name="pstrOBID">The OBID of the new object</param>
		''' <param name="pstrUID">The IObject.UID of the new object</param>
		''' <param name="pstrName">The new object's IObject.Name</param>
		''' <param name="pstrDescription">The new object's IObject.Description</param>
		''' <returns>Newly instantiated IObject that does not reside in the SPF Client Data Cache</returns>
		Public Shared Function CreateObjectLocally(ByVal pobjSPFSession As SPFSession, ByVal pstrClassDefinitionUID As String, ByVal pstrOBID As String, ByVal pstrUID As String, ByVal pstrName As String, ByVal pstrDescription As String) As IObject
			Return CreateObjectLocally(pobjSPFSession, GetXmlElement(pobjSPFSession, pstrClassDefinitionUID, pstrOBID, pstrUID, pstrName, pstrDescription, SPFDate.CreateLocal(Date.Now), SPFDate.TerminationDate))
		End Function

		''' <summary>
		''' Creates an IObject that is suitable for instantiating a PPM object locally.
		''' </summary>
		''' <param name="pobjSPFSession">The SPFSession object to which this object will belong</param>
		''' <param name="pstrClassDefinitionUID">The ClassDefinitionID of the desired new object</param>
		''' <param name="pstrName">The new object's IObject.Name</param>
		''' <param name="pstrDescription">The new object's IObject.Description</param>
		''' <returns>Newly instantiated IObject that does not reside in the SPF Client Data Cache</returns>
		Public Shared Function CreateObjectLocally(ByVal pobjSPFSession As SPFSession, ByVal pstrClassDefinitionUID As String, ByVal pstrName As String, ByVal pstrDescription As String) As IObject
			Dim objGuid As String = Guid.NewGuid.ToString
			Return CreateObjectLocally(pobjSPFSession, pstrClassDefinitionUID, objGuid, objGuid, pstrName, pstrDescription)
		End Function

		''' <summary>
		''' Instantiates a Relationship into the SPF Client Data cache.
		''' </summary>
		''' <param name="pobjSPFSession">The SPFSession object to which this object will belong</param>
		''' <param name="pstrRelDefUID">UID of the PropertyModelRelDef that governs this IRel</param>
		''' <param name="pobjEnd1">Schema Object on End1</param>
		''' <param name="pobjEnd2">Schema Object on End2</param>
		''' <returns>Newly instantiated Relationship as an IRel Interface.</returns>
		''' <remarks>Uses the GetXmlElement method to get a template XmlElement that is customized for this particular relationship..</remarks>
		Public Shared Function CreateRel(ByVal pobjSPFSession As SPFSession, ByVal pstrRelDefUID As String, _
                ByVal pobjEnd1 As IObject, ByVal pobjEnd2 As IObject, ByVal pstrOrderValue As String) As IRel

            ' A Rel uses one fresh GUID as both OBID and UID.
            Dim strGuid As String = Guid.NewGuid.ToString
            ' "Rel" must itself map to a domain, because CreateObject applies its domain check to
            ' it.
            Dim nodObjectXml As XmlElement = GetXmlElement(pobjSPFSession, "Rel", strGuid, strGuid, "", "", SPFDate.CreateLocal(Date.Now), SPFDate.TerminationDate)
            ' IRel is appended after IObject, as its sibling under the Rel element.
            Dim xelIRel As XmlElement = nodObjectXml.AppendChild(nodObjectXml.OwnerDocument.CreateElement("IRel"))

            xelIRel.SetAttribute("DefUID", pstrRelDefUID)

            xelIRel.SetAttribute("UID1", pobjEnd1.UID)
            xelIRel.SetAttribute("UID2", pobjEnd2.UID)
            ' DomainUID attributes are written only for ends that have a non-empty domain.
            If Not pobjEnd1.DomainUID Is Nothing AndAlso pobjEnd1.DomainUID <> "" Then xelIRel.SetAttribute("DomainUID1", pobjEnd1.DomainUID)
            If Not pobjEnd2.DomainUID Is Nothing AndAlso pobjEnd2.DomainUID <> "" Then xelIRel.SetAttribute("DomainUID2", pobjEnd2.DomainUID)
            xelIRel.SetAttribute("OBID1", pobjEnd1.OBID)
            xelIRel.SetAttribute("OBID2", pobjEnd2.OBID)

            ' Empty and "0" both leave OrderValue out, so the two mean the same.
            If Not String.IsNullOrEmpty(pstrOrderValue) Then
                If pstrOrderValue <> "0" Then xelIRel.SetAttribute("OrderValue", pstrOrderValue)
            End If

            Dim objIRel As IRel = CType(CreateObject(pobjSPFSession, nodObjectXml).Interfaces("IRel"), IRel)
            ' Runs after CreateObject, so End1's domain default container overrides the one chosen
            ' from the Rel class's domain.
            SetContainerIDForRelationship(pobjSPFSession, objIRel, pobjEnd1, pobjEnd2)

			' The sign marks the side: for rel def "X", End1 gets "+X" and End2 gets "-X".
			' CreateComplexObjects uses the same prefixes to choose End1.
			pobjEnd1.IObject.ExpandedPathDefs.Add("+" & pstrRelDefUID)
			pobjEnd2.IObject.ExpandedPathDefs.Add("-" & pstrRelDefUID)
            ' Registers the rel in both ends' relationship lists, so the ends see it without a new
            ' query.
            pobjEnd1.GetEnd1Relationships.Add(objIRel)
            pobjEnd2.GetEnd2Relationships.Add(objIRel)

			Return objIRel
		End Function

		''' <summary>
        ''' Creates a relationship based on the given end objects, the relationship UID will be generated by Session.GenerateRelationshipUID
        ''' </summary>
        ''' <param name="pobjSPFSession">Session in which the relationship exists</param>
        ''' <param name="pstrRelDefUID">UID of the RelationshipDefinition of this relationship.</param>
        ''' <param name="pobjEnd1">End 1 of the relationship</param>
        ''' <param name="pobjEnd2">End 2 of the relationship</param>
        ''' <returns>The created relationship</returns>
        ''' <remarks>
        ''' No other Interfaces for the relationship other than IRel will be created.
        ''' The method will create instructions in the SPF client data cache but will not persist them in the database.
        ''' </remarks>
        Public Shared Function CreateRel(ByVal pobjSPFSession As SPFSession, ByVal pstrRelDefUID As String, ByVal pobjEnd1 As SPF.Client.Schema.Interface.IObject, ByVal pobjEnd2 As SPF.Client.Schema.Interface.IObject) As SPF.Client.Schema.Interface.IRel
            Return CreateRel(pobjSPFSession, pstrRelDefUID, pobjEnd1, pobjEnd2, "")
        End Function

		''' <summary>
        ''' Creates a relationship based on the given end objects, with the given relationship UID 
		''' </summary>
        ''' <param name="pobjSPFSession">Session in which the relationship exists</param>
        ''' <param name="pstrRelDefUID">UID of the RelationshipDefinition of this relationship.</param>
        ''' <param name="pobjEnd1">End 1 of the relationship</param>
        ''' <param name="pobjEnd2">End 2 of the relationship</param>
        ''' <param name="pstrRelUID">Realtionship UID.</param>
        ''' <returns>The created relationship</returns>
        ''' <remarks>
        ''' No other Interfaces for the relationship other than IRel will be created.
		''' The method will create instructions in the SPF client data cache but will not persist them in the database.
		''' </remarks>
        Public Shared Function CreateRel(ByVal pobjSPFSession As SPFSession, ByVal pstrRelDefUID As String, ByVal pobjEnd1 As SPF.Client.Schema.Interface.IObject, ByVal pobjEnd2 As SPF.Client.Schema.Interface.IObject, ByVal pstrRelUID As String, ByVal pstrRelOBID As String, ByVal pobjTerminationDate As SPFDate) As SPF.Client.Schema.Interface.IRel
			' The caller supplies OBID, UID and termination date. Name, Description and
			' CreationDate are left out of the XML because Nothing is passed for them.
			Dim nodObjectXml As XmlElement = GetXmlElement(pobjSPFSession, "Rel", pstrRelOBID, pstrRelUID, Nothing, Nothing, Nothing, pobjTerminationDate)
            Dim xelIRel As XmlElement = nodObjectXml.AppendChild(nodObjectXml.OwnerDocument.CreateElement("IRel"))

            xelIRel.SetAttribute("DefUID", pstrRelDefUID)

            xelIRel.SetAttribute("UID1", pobjEnd1.UID)
            xelIRel.SetAttribute("UID2", pobjEnd2.UID)
            If Not pobjEnd1.DomainUID Is Nothing AndAlso pobjEnd1.DomainUID <> "" Then xelIRel.SetAttribute("DomainUID1", pobjEnd1.DomainUID)
            If Not pobjEnd2.DomainUID Is Nothing AndAlso pobjEnd2.DomainUID <> "" Then xelIRel.SetAttribute("DomainUID2", pobjEnd2.DomainUID)
            xelIRel.SetAttribute("OBID1", pobjEnd1.OBID)
            xelIRel.SetAttribute("OBID2", pobjEnd2.OBID)

			Dim objIRel As IRel = CType(CreateObject(pobjSPFSession, nodObjectXml).Interfaces("IRel"), IRel)
            SetContainerIDForRelationship(pobjSPFSession, objIRel, pobjEnd1, pobjEnd2)

			' Same sign convention as above. Unlike the five-argument overload, this writes no
			' OrderValue and does not add the rel to the ends' relationship lists.
			pobjEnd1.IObject.ExpandedPathDefs.Add("+" & pstrRelDefUID)
			pobjEnd2.IObject.ExpandedPathDefs.Add("-" & pstrRelDefUID)

			Return objIRel
		End Function

        Public Shared Sub SetContainerIDForRelationship(ByVal pobjSPFSession As SPFSession, ByVal pobjIRel As IRel, ByVal pobjEnd1 As SPF.Client.Schema.Interface.IObject, ByVal pobjEnd2 As SPF.Client.Schema.Interface.IObject)
            Dim strEnd1Domain As String = pobjSPFSession.ClassDefsWithDomain(pobjEnd1.ClassDefinitionUID)
            Dim strEnd2Domain As String = pobjSPFSession.ClassDefsWithDomain(pobjEnd2.ClassDefinitionUID)

            ' The relationship takes End1's domain, so End2's class has no effect on the default
            ' container.
            Dim strRelDomain As String = strEnd1Domain
            Dim strDefaultContainerID As String = pobjSPFSession.DomainDefaultContainers(strRelDomain)
            ' ContainerID changes only when that domain has a non-empty default container.
            If Not String.IsNullOrEmpty(strDefaultContainerID) Then pobjIRel.IObject.ContainerID = strDefaultContainerID
            ' When End1 has a container object, the rel is given that same container.
            If Not pobjEnd1.Container Is Nothing Then
                pobjIRel.IObject.Container = pobjEnd1.Container
            ElseIf Not pobjEnd2.Container Is Nothing Then
                pobjIRel.IObject.Container = pobjEnd2.Container
            End If
        End Sub

		''' <summary>
		''' Create a DeleteInstruction for the given IObject with the given UID.
		''' </summary>
		''' <param name="pobjSPFSession">The session of the given IObject</param>
		''' <param name="pstrUID">The UID with which to query for the cache's instance of the object</param>
		''' <param name="pstrDeleteTransition">The transition to be used for this DeleteInstruction</param>
		''' <returns>The DeleteInstruction for the given IObject with the given UID.</returns>
		''' <remarks>
		''' The DeleteInstruction will be instantiated into the SPF Client Data Cache; it will be persisted to the database on the next save.
		''' </remarks>
		Public Shared Function CreateDeleteInstruction(ByVal pobjSPFSession As SPFSession, ByVal pstrUID As String, ByVal pstrDeleteTransition As String) As IObject
            ' RefClass defaults to "Rel".
            Return CreateDeleteInstruction(pobjSPFSession, pstrUID, pstrDeleteTransition, "Rel")
		End Function

        ''' <summary>
        ''' Create a DeleteInstruction for the given IObject with the given UID.
        ''' </summary>
        ''' <param name="pobjSPFSession">The session of the given IObject</param>
        ''' <param name="pstrUID">The UID with which to query for the cache's instance of the object</param>
        ''' <param name="pstrDeleteTransition">The transition to be used for this DeleteInstruction</param>
        ''' <param name="pstrRefClass">The value of the RefClass property for the created instruction.  Defaults to Rel.</param>
        ''' <returns>The DeleteInstruction for the given IObject with the given UID.</returns>
        ''' <remarks>
        ''' The DeleteInstruction will be instantiated into the SPF Client Data Cache; it will be persisted to the database on the next save.
        ''' </remarks>
        Public Shared Function CreateDeleteInstruction(ByVal pobjSPFSession As SPFSession, ByVal pstrUID As String, ByVal pstrDeleteTransition As String, ByVal pstrRefClass As String) As IObject
            Dim strInstructionGuid As String = Guid.NewGuid.ToString
            ' The name is "Delete_" plus the target UID, so UID "A1" gives "Delete_A1". The
            ' instruction gets its own GUID as OBID and UID, and goes through CreateObject's
            ' domain check.
            Dim objIObject As IObject = CreateObject(pobjSPFSession, "DeleteInstruction", strInstructionGuid, strInstructionGuid, "Delete_" & pstrUID, "")

            ' IRefObject Interface
            Dim objIRefObject As Model.IInterface = objIObject.Interfaces.Add("IRefObject")
            ' The target is identified by RefClass and RefUID only; RefName is left empty.
            objIRefObject.Properties.Add("RefClass").SetValue(pstrRefClass)
            objIRefObject.Properties.Add("RefUID").SetValue(pstrUID)
            objIRefObject.Properties.Add("RefName").SetValue("")

            ' IRefRel Interface
            objIRefObject = objIObject.Interfaces.Add("IRefRel")
            ' IRefRel is always added with empty values, even when the target is an object.
            objIRefObject.Properties.Add("RefDefUID").SetValue("")
            objIRefObject.Properties.Add("RefUID1").SetValue("")
            objIRefObject.Properties.Add("RefUID2").SetValue("")

            ' IInstruction Interface
            objIRefObject = objIObject.Interfaces.Add("IInstruction")

            ' IDeleteInstruction Interface
            objIRefObject = objIObject.Interfaces.Add("IDeleteInstruction")
            ' The transition is stored exactly as given, with no check made here.
            objIRefObject.Properties.Add("DeleteTransition").SetValue(pstrDeleteTransition)

            Return objIObject
        End Function

		''' <summary>
        ''' Create a File object for a design file
		''' </summary>
        Public Shared Function CreateFileObject(ByVal pobjSPFWindowsClient As SPFWindowsClient, ByVal pnodFileInfo As System.IO.FileInfo) As FileCreationResult
            Return (CreateFileObject(pobjSPFWindowsClient, "SPFDesignFile", pnodFileInfo))
        End Function

		''' <summary>
        ''' Create a File object of the given class definition
		''' </summary>
        Public Shared Function CreateFileObject(ByVal pobjSPFWindowsClient As SPFWindowsClient, ByVal pstrClassDefinitionUID As String, ByVal pnodFileInfo As System.IO.FileInfo) As FileCreationResult
            ' The dot is removed, the result trimmed and upper-cased: "Plan.dwg" gives "DWG". A
            ' file with no extension gives "".
            Dim strKey As String = pnodFileInfo.Extension.Replace(".", "").Trim.ToUpper
            ' The result is used below without a Nothing check, so the extension must map to a
            ' configured file type.
            Dim objFileType As ISPFFileType = pobjSPFWindowsClient.ClientUIConfiguration.FileTypes.GetFileTypeForFileExtension(strKey)
            Dim objClassDef As IClassDef = pobjSPFWindowsClient.SPFSession.ClientSchema.Item(pstrClassDefinitionUID)

            Dim objIObject As IObject = objClassDef.Instantiate(True)
            objIObject.Name = pnodFileInfo.Name
            ' For example "Type is DWG".
            objIObject.Description = "Type is " & strKey

            Dim objISPFFile As ISPFFile = objIObject.Interfaces("ISPFFile")
            objISPFFile.SPFLocalDirectory = pnodFileInfo.Directory.FullName
            objISPFFile.SPFLocalFileName = pnodFileInfo.Name
            objISPFFile.SPFLocalHostName = System.Environment.MachineName
            CType(objIObject.Interfaces("ISPFFile"), ISPFFile).SetFileInfo(pnodFileInfo)
            ' The typed flag is read only when the file type carries the property. A False or
            ' missing flag leaves SPFEditInd untouched; the same applies to SPFViewInd below.
            If objFileType.Properties.Contains("SPFFileEditable") AndAlso objFileType.SPFFileEditable = True Then
                objIObject.Interfaces("ISPFBusinessFile").Properties("SPFEditInd").SetValue(objFileType.SPFFileEditable)
            End If
            If objFileType.Properties.Contains("SPFFileViewable") AndAlso objFileType.SPFFileViewable = True Then
                objIObject.Interfaces("ISPFBusinessFile").Properties("SPFViewInd").SetValue(objFileType.SPFFileViewable)
            End If

            ' The file is End1 and its file type is End2, with no order value.
            Dim objIRel As IRel = CreateRel(pobjSPFWindowsClient.SPFSession, "SPFFileFileType", objIObject, objFileType.IObject)

            Dim objFileCreationResult As New FileCreationResult(objIObject, objFileType, objIRel)
            Return objFileCreationResult
        End Function

		''' <summary>
        ''' Create the set of relationships and associated objects described in the given XML string.
		''' </summary>
		''' <param name="pobjCreationResult">The pobjCreationResult has information returned from the server regarding new node and associated objects and relationships</param>
		''' <remarks>
        ''' This method is used to consume the ComplexGraph string returned from the server and persist it in the cached store.
        ''' 
		''' The ComplexString is a delimited string that represents a complex graph 
		''' 1. Each individual node in the tree is delimted by $
		''' 2. Each string is of the form Sequence/ClassDef/RelDef
		''' 3. nodeSequence - Unique sequence number
		''' 4. ClassDef - Class Definition for ISchemaObject
		''' 5. RelDef - For top most node, the parent is the classified node for which this is created 
		''' and hence the parent is already known to the server.
		''' 0/Class/ No elements for RelDef   For all nodes other than first and second node, sequnce Element is not present.
		''' 1/Class/RelDef    RelDef identifies the type of relationship between the node and its parent node
		''' 'EndUser/Authorize/ Second element onwards
		''' </remarks>
        Public Shared Function CreateComplexObjects(ByVal pobjSPFSession As SPFSession, ByVal pobjCreationResult As CreateClassDefResult) As SPF.Client.Schema.Collection.IObjectDictionary
            Return CreateComplexObjects(pobjSPFSession, pobjCreationResult, Nothing)
        End Function

		''' <summary>
        ''' Create the set of relationships and associated objects described in the given ComplexGraph string.  The first
        ''' Object in the graph will be related to the ClassifiedIObject specified by the CreateClassDefResult.
		''' </summary>
        ''' <param name="pobjCreationResult">The pobjCreationResult has information returned from the server regarding new node and associated objects and relationships</param>
		''' <remarks>
        ''' This method is used to consume the ComplexGraph string returned from the server and persist it in the cached store.
        ''' 
		''' The ComplexString is a delimited string that represents a complex graph 
		''' 1. Each individual node in the tree is delimted by $
		''' 2. Each string is of the form Sequence/ClassDef/RelDef
		''' 3. nodeSequence - Unique sequence number
		''' 4. ClassDef - Class Definition for ISchemaObject
		''' 5. RelDef - For top most node, the parent is the classified node for which this is created 
		''' and hence the parent is already known to the server.
		''' 0/Class/ No elements for RelDef   For all nodes other than first and second node, sequnce Element is not present.
		''' 1/Class/RelDef    RelDef identifies the type of relationship between the node and its parent node
		''' 'EndUser/Authorize/ Second element onwards
		''' </remarks>
        Public Shared Function CreateComplexObjects(ByVal pobjSPFSession As SPFSession, ByVal pobjCreationResult As CreateClassDefResult, ByVal pobjClassification As ISPFObjClass) As SPF.Client.Schema.Collection.IObjectDictionary
            Dim objObjectDictionary As New SPF.Client.Schema.Collection.ObjectDictionary(pobjSPFSession)
            Dim arrData() As String = Nothing
            Dim hshNodeSequence As New Hashtable
            Dim arrObjectDetail() As String

            ' Values calculated for each node
            Dim intNodeSequence As Integer
            Dim objCreateIObject As IObject
            Dim strClassDef As String
            Dim strParentNodeDetails As String = ""
            Dim strParentNodeClass As String = ""

            ' The graph is split on "$", and empty segments, such as the one after a trailing "$",
            ' are skipped.
            arrData = pobjCreationResult.ComplexGraph.Split(CType("$", Char))
            For Each strData As String In arrData
                ' Each node is sepearted by "$"
                If strData <> "" Then
                    ' First element is node sequence
                    arrObjectDetail = strData.Split(CType("/", Char))
                    ' CInt throws when the first field is not numeric.
                    intNodeSequence = CInt(arrObjectDetail(0))
                    strClassDef = arrObjectDetail(1)

                    ' Create a node
                    Dim objClassDef As IClassDef = pobjSPFSession.ClientSchema.Item(strClassDef)
                    objCreateIObject = objClassDef.Instantiate(True)
                    ' Hashtable.Add throws ArgumentException on a repeated sequence number. Nodes
                    ' are keyed by Integer and rels by String, so the two kinds never collide.
                    hshNodeSequence.Add(intNodeSequence, objCreateIObject)
                    objObjectDictionary.Add(objCreateIObject)

                    ' The rel def read from the previous segment links this node to the node
                    ' numbered one less. Sequence numbers must therefore run consecutively,
                    ' because a gap yields Nothing as the other end.
                    If strParentNodeDetails <> "" Then
                        ' Check for plus or minus and create rel between child and parent
                        Dim objIRel As IRel
                        ' "+" makes the previous node End1, so "0/A/+R$1/B/" relates A as End1 to
                        ' B as End2. Any other first character makes the new node End1, and the
                        ' first character is dropped either way.
                        If strParentNodeDetails.StartsWith("+") Then
                            objIRel = CreateRel(pobjSPFSession, strParentNodeDetails.Substring(1), hshNodeSequence(intNodeSequence - 1), objCreateIObject)
                        Else
                            objIRel = CreateRel(pobjSPFSession, strParentNodeDetails.Substring(1), objCreateIObject, hshNodeSequence(intNodeSequence - 1))
                        End If
                        ' Keyed by the declaring node's class, so two rels declared by nodes of
                        ' the same class throw ArgumentException.
                        hshNodeSequence.Add(strParentNodeClass & "-Rel", objIRel.IObject)
                        objObjectDictionary.Add(objIRel.IObject)
                    End If

                    ' A segment with no third field keeps the previous rel def for the next node.
                    ' "1/B/" has an empty third field, which leaves the next node unlinked.
                    If arrObjectDetail.Length >= 3 Then
                        strParentNodeDetails = arrObjectDetail(2)
                        strParentNodeClass = strClassDef
                    End If

                    ' Every node of ClassifiedClassDef is linked, not only the first, with the
                    ' classification as End1. When no classification is given, no such links are
                    ' made.
                    If Not pobjClassification Is Nothing And pobjCreationResult.ClassifiedClassDef = strClassDef Then
                        Dim objIRel As IRel = CreateRel(pobjSPFSession, pobjCreationResult.ClassifiedRelDef, pobjClassification.IObject, objCreateIObject)
                        objObjectDictionary.Add(objIRel.IObject)
                    End If
                End If
            Next

            Return objObjectDictionary
        End Function
    End Class
End Namespace
