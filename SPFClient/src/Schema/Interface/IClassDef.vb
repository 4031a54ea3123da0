Namespace Schema.Interface
    Public Class IClassDef : Inherits SPF.Client.Schema.Model.InterfaceBase

        Public Sub New(ByVal pobjParent As SPF.Client.Schema.Model.ClassBase)
            MyBase.New("IClassDef", pobjParent)

        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

#Region "Public Methods"
        ''' <summary>
        ''' Retrieves the ClassDef and any dependent objects and returns a Dictionary of the retrieved items.  This method will
        ''' initialize the SchemaClass as necessary.
        ''' </summary>
        ''' <returns>An ObjectDictionary containing the retrieved objects</returns>
        ''' <remarks>Use this method to create and store complex objects.</remarks>
        Public Function Create() As SPF.Client.Schema.Collection.IObjectDictionary
            Dim objDict As SPF.Client.Schema.Collection.IObjectDictionary = Nothing
            Dim objR As CreateClassDefResult
            ' GetCreateClassDefs returns Nothing when the server request fails or the reply holds
            ' no container, and that result is passed on to CreateComplexObjects as it is.
            objR = GetCreateClassDefs()
            objDict = SPF.Client.Schema.Utilities.CreateComplexObjects(Me.IObject.SPFSession, objR)
            Return objDict
        End Function

        ''' <summary>
        ''' Instantiates an object of the given ClassDef.  This method does not publish the object to the server.  Additionally, this method
        ''' will initialize the SchemaClass as necessary.
        ''' </summary>
        ''' <param name="pblnAddRequired">Set to true to add any required IDefs.</param>
        ''' <remarks>This method does not publish the object to the server.</remarks>
        Public Function Instantiate(ByVal pblnAddRequired As Boolean) As IObject
            Dim objIObject As IObject
            ' The object is built locally from this ClassDef's UID. Nothing is sent to the server
            ' here.
            objIObject = SPF.Client.Schema.Utilities.CreateObject(Me.IObject.SPFSession, Me.IObject.UID)
            If pblnAddRequired = True Then
                AddRequiredIDefs(objIObject)
            End If
            Dim strContainerID As String = GetDefaultContainerID()
            ' ContainerID is overwritten only when a default container is found; otherwise the
            ' value set by CreateObject stays.
            If String.IsNullOrEmpty(strContainerID) = False Then
                objIObject.ContainerID = strContainerID
            End If
            Return objIObject
        End Function

        ''' <summary>
        ''' Retrieves the default instantiation interface for the current ClassDef or nothing if one does not exist.
        ''' </summary>
        Public Function GetPrimaryInterfaceDef() As IObject
            ' Only one PrimaryInterface relationship is read, and only from relationships already
            ' on the client. Nothing is returned when none is loaded.
            Dim objIRel As IRel = Me.IObject.GetEnd1Relationships.GetRel("PrimaryInterface", SPF.Client.Schema.Collection.ExpandRelationSource.Client)
            If objIRel IsNot Nothing Then
                Return objIRel.GetEnd2
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Retrieves the default containerID for the ClassDef.  If null, the administration ID found in the SPFSession will be returned.
        ''' </summary>
        ''' <returns>The container ID of the container or null if one is not found.</returns>
        ''' <remarks>Will look for a DomainDefaultContainer relationship between the callers ClassDef (or its domain) and a container.</remarks>
        Public Function GetDefaultContainerID() As String
            Dim strContainerID As String
            ' This takes two lookups: the ClassDef UID maps to its domain definition UID, and that
            ' UID maps to the domain's default container ID.
            Dim strDomainDefinitionUID As String = CStr(Me.IObject.SPFSession.ClassDefsWithDomain(Me.IObject.UID))
            strContainerID = Me.IObject.SPFSession.DomainDefaultContainers(strDomainDefinitionUID)
            Return strContainerID
        End Function

        ''' <summary>
        ''' Retrieves the ClassDefs realized IDefs and finds any PropertyDefs exposed by the IDef.
        ''' </summary>
        ''' <returns>An ObjectDictionary of PropertyDefs</returns>
        Public Function GetPropertyDefsForRealizedInterfaceDefs() As SPF.Client.Schema.Collection.IObjectDictionary
            Dim objIObj As IObject
            Dim objIDef As IObject
            'Retrieve PropertyDef Objects
            Dim objColl As New SPF.Client.Schema.Collection.ObjectDictionary(Me.IObject.SPFSession)

            ' Two hops are made: ClassDef to InterfaceDef through Realizes, then InterfaceDef to
            ' PropertyDef through Exposes. Both hops use client-side relationships only, with no
            ' server fallback.
            For Each objIObj In Me.IObject.GetEnd1Relationships.GetRels("Realizes", SPF.Client.Schema.Collection.ExpandRelationSource.Client).GetEnd2s
                For Each objIDef In objIObj.GetEnd1Relationships.GetRels("Exposes", SPF.Client.Schema.Collection.ExpandRelationSource.Client).GetEnd2s
                    objColl.Add(objIDef)
                Next
            Next


            Return objColl
        End Function

        ''' <summary>
        ''' Finds any InterfaceDefs that are optional and returns them in a collection.
        ''' </summary>
        ''' <remarks>This is specifically for the classDef.</remarks>
        Public Function GetOptionalInterfaceDefs() As SPF.Client.Schema.Collection.IObjectDictionary
            Dim objColl As New SPF.Client.Schema.Collection.ObjectDictionary(Me.IObject.SPFSession)
            ' Only client-side relationships are read. Unlike AddRequiredIDefs there is no server
            ' fallback, so Realizes relationships not yet loaded give an empty result.
            For Each objIRel As IRel In CType(Me.IObject.GetEnd1Relationships.GetRels("Realizes", SPF.Client.Schema.Collection.ExpandRelationSource.Client), SPF.Client.Schema.Collection.RelDictionary)
                If objIRel.IsRequired = False Then
                    objColl.Add(objIRel.GetEnd2)
                End If
            Next
            Return objColl
        End Function

        ''' <summary>
        ''' Iterates through all of the ClassDefs Realizes relationships and adds the end2 of the relationship to the IObject's
        ''' interfaces collection if the relationship is a required relationship.  This method is recursive as it will add any 
        ''' required IDefs for each IDef added.
        ''' </summary>
        ''' <param name="pobjIObject">The IObject from which to add the IDefs.</param>
        Public Sub AddRequiredIDefs(ByVal pobjIObject As IObject)
            Dim objIDefRel As IRel
            Dim objReln As SPF.Client.Schema.Collection.IRelDictionary = Me.IObject.GetEnd1Relationships.GetRels("Realizes", SPF.Client.Schema.Collection.ExpandRelationSource.Client)
            ' The server is queried only when the client holds no Realizes relationships at all. A
            ' partial client-side set is used as it is.
            If objReln.Count = 0 Then objReln = Me.IObject.GetEnd1Relationships.GetRels("Realizes", SPF.Client.Schema.Collection.ExpandRelationSource.Server)
            For Each objIDefRel In CType(objReln, SPF.Client.Schema.Collection.RelDictionary)
                If objIDefRel.IsRequired = True Then
                    ' Indexing Interfaces with True adds the InterfaceDef to the object when it is
                    ' missing, before its required properties are added.
                    Dim objInt As SPF.Client.Schema.Model.IInterface = CType(pobjIObject.Interfaces(objIDefRel.GetEnd2.UID, True), Schema.Model.IInterface)
                    objInt.AddRequiredProperties()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Partially implements the rule for CreateClassDef by retrieving a UID based on the ClassDef (the same UID as the
        ''' classDef) and the UIDDef property.
        ''' </summary>
        ''' <param name="pobjIObject">The IObject to which the UID will be assigned.</param>
        ''' <remarks>This should be called from SchemaService.GenerateUIDForNewObject as it does not check if the
        ''' object to be instantiated is not a ClassDef.
        ''' <para>This does not apply to item 7 in the Create rule for ClassDef which is outlined below:</para>
        ''' <para>7.    If the const property is populated on the ClassDef, they should be stored as strings in the 
        ''' newly instantiated object. For properties not populated either the default value (type default or user
        ''' specified default value) or null will be stored. For multi-valued properties an empty list is the default 
        ''' values and may be stored by default.</para></remarks>
        Public Sub GenerateUIDFromUIDDef(ByVal pobjIObject As IObject)

            Dim strUID As String
            Dim strTempUIDDef As String
            Dim strUIDPart As String
            ' Without ISPFClassDefExt or an SPFUIDDef property, the object's UID is left
            ' untouched.
            If Me.IObject.Interfaces.Contains("ISPFClassDefExt") = True Then
                If Me.IObject.Interfaces("ISPFClassDefExt").Properties.Contains("SPFUIDDef") Then
                    strUID = ""
                    strTempUIDDef = Me.IObject.Interfaces("ISPFClassDefExt").Properties("SPFUIDDef").ToString

                    ' SPFUIDDef is a comma-separated list of tokens, and each token's value is
                    ' appended with an underscore between values. Keywords match by prefix and
                    ' ignore case. They are tested before attribute names, so an attribute whose
                    ' name starts with CURRENTCONFIG, CONFIGLEVEL, GUID or PARENT is never looked
                    ' up. Example: "GUID,Name" with Name = "Pump A" gives "<new guid>_Pump_A".
                    For Each s In strTempUIDDef.Split(CChar(","))

                        strUIDPart = CStr(s)
                        If strUIDPart.ToUpper.StartsWith("CURRENTCONFIG") Then
                            ' A token that adds an empty value leaves strUID empty, so the next
                            ' token is appended without a leading underscore.
                            If strUID = "" Then
                                strUID = Me.IObject.SPFSession.ConfigurationCreate.ConfigurationString
                            Else
                                strUID = strUID & "_" & Me.IObject.SPFSession.ConfigurationCreate.ConfigurationString
                            End If

                        ElseIf strUIDPart.ToUpper.StartsWith("CONFIGLEVEL") Then
                            ' The digits after CONFIGLEVEL index ConfigurationCreate.Levels; for
                            ' example, CONFIGLEVEL2 reads Levels(2). Integer.Parse throws on a
                            ' missing or non-numeric ordinal.
                            Dim strOrdinal As String = strUIDPart.Substring("CONFIGLEVEL".Length)
                            Dim intOrdinal As Integer = Integer.Parse(strOrdinal)
                            If strUID = "" Then
                                strUID = Me.IObject.SPFSession.ConfigurationCreate.Levels(intOrdinal).Name
                            Else
                                strUID = strUID & "_" & Me.IObject.SPFSession.ConfigurationCreate.Levels(intOrdinal).Name
                            End If

                        ElseIf strUIDPart.ToUpper.StartsWith("GUID") Then
                            If strUID = "" Then
                                strUID = Guid.NewGuid.ToString
                            Else
                                strUID = strUID & "_" & Guid.NewGuid.ToString
                            End If


                        ElseIf strUIDPart.ToUpper.StartsWith("PARENT") Then
                            ' PARENT contributes the literal text PARENT, not a value taken from a
                            ' parent object.
                            Dim str As String = "PARENT"
                            If strUID = "" Then
                                strUID = str
                            Else
                                strUID = strUID & "_" & str

                            End If

                        ElseIf strUIDPart.StartsWith("+") Or strUIDPart.StartsWith("-") Then
                            'do nothing at this point
                        Else
                            'attribute = name of attribute. Either system attribute or property
                            If IsNothing(pobjIObject.Attributes(strUIDPart)) = False Then
                                ' A token naming an existing attribute contributes that
                                ' attribute's display value. Otherwise, below, the token text
                                ' itself is used.
                                If strUID = "" Then
                                    strUID = pobjIObject.Attributes(strUIDPart).DisplayValue
                                Else
                                    strUID = strUID & "_" & pobjIObject.Attributes(strUIDPart).DisplayValue
                                End If


                            Else
                                If strUID = "" Then
                                    strUID = strUIDPart
                                Else
                                    strUID = strUID & "_" & strUIDPart
                                End If

                            End If
                        End If
                    Next
                    ' Spaces are replaced only after the whole UID is built, so they are replaced
                    ' in attribute values, configuration names and literal tokens alike.
                    pobjIObject.Properties("UID").SetValue(strUID.Replace(" ", "_"))
                End If
            End If
        End Sub

#End Region

#Region "Private Methods"
        ''' <summary>
        ''' Retrieves all of the required information to create ClassDefs.
        ''' </summary>
        ''' <returns>A CreateClassDefResult structure.</returns>
        Private Function GetCreateClassDefs() As CreateClassDefResult
            Dim objSR As SPF.Client.Administration.ServerRequest
            ' The request is keyed by the ClassDef's OBID, not its UID.
            objSR = New SPF.Client.Administration.ServerRequest(Me.IObject.SPFSession, "GetCreateClassDefs")
            objSR.AddQueryElement("ClassDef", Me.IObject.OBID)

            objSR.Execute()

            ' Nothing is returned when the request fails or the reply holds no Container.
            If objSR.HasFailures = False Then
                Dim objContainer As SPF.Client.Schema.Collection.IObjectDictionary = Me.IObject.SPFSession.InstantiateContainer(objSR.Response.SelectSingleNode("/Reply/Container"))
                If objContainer Is Nothing = False Then
                    Dim strClassDefBase64String As String = ""
                    Dim strCreateCDExcludedSGBase64String As String = ""
                    Dim strCreateCDSGBase64String As String = ""
                    Dim strCommands As String = ""
                    Dim obj As SPF.Client.Schema.Model.StructuredObject
                    For Each obj In objContainer.GetStructure
                        For Each objPair As DictionaryEntry In obj.Properties
                            ' Only the ClassDef and ComplexGraph properties are read. When several
                            ' structured objects carry the same key, the last one read wins.
                            Select Case CStr(objPair.Key)
                                Case "ClassDef"
                                    strClassDefBase64String = CStr(objPair.Value)
                                Case "ComplexGraph"
                                    strCreateCDSGBase64String = CStr(objPair.Value)
                            End Select
                        Next
                    Next
                    Return New CreateClassDefResult(strClassDefBase64String, strCreateCDSGBase64String, strCreateCDExcludedSGBase64String, strCommands)
                End If

            End If

            Return Nothing
        End Function
#End Region


    End Class
End Namespace
