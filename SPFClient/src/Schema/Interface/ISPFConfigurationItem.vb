' Works with one node of a configuration tree whose nodes are linked by SPFConfigurationTree
' relationships and whose root carries ISPFConfigurationTop. GetParentConfig is the single step
' upward, and the other methods recurse or loop over it. They build an XML path of Level elements
' from just below the root down to this node, find the first-level ancestor, match or create a
' session configuration, and collect role assignments inherited from ancestors.
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model


Namespace Schema.Interface
Public Class ISPFConfigurationItem
    Inherits InterfaceBase


#Region " Constructor and Initialise "

    Public Sub New(ByVal pobjParent As ClassBase)
        MyBase.New("ISPFConfigurationItem", pobjParent)
    End Sub

    Protected Overrides Sub OnInitialiseProperties()

    End Sub

#End Region

#Region " Shared SPFConfiguration Functions "

    ''' <summary>
    ''' For the root itself the element comes back with no Level children. In a tree Top, A, B, C,
    ''' calling this on C yields Level elements A, B, C in that order, because GetNextLevelNode
    ''' emits the ancestors before GetLevelNode adds C.
    ''' </summary>
    Public Function GetConfigurationNode(ByVal pblnForCreate As Boolean) As System.Xml.XmlElement
        Dim objXmlDoc As New Xml.XmlDocument
        Dim objConfigurationElement As Xml.XmlElement
        If pblnForCreate Then
            objConfigurationElement = objXmlDoc.CreateElement("ConfigurationCreate")
        Else
            objConfigurationElement = objXmlDoc.CreateElement("ConfigurationQuery")
        End If

        If Not IObject.Interfaces.Contains("ISPFConfigurationTop") Then
            GetNextLevelNode(objConfigurationElement)
            GetLevelNode(objConfigurationElement)
        End If

        Return objConfigurationElement
    End Function

    Public Sub GetLevelNode(ByVal pobjParent As System.Xml.XmlElement)

        Dim objLevelElement As Xml.XmlElement = _
            pobjParent.OwnerDocument.CreateElement("Level")
        objLevelElement.SetAttribute("DomainUID", IObject.DomainUID)
        objLevelElement.SetAttribute("UID", IObject.UID)
        objLevelElement.SetAttribute("OBID", IObject.OBID)
        objLevelElement.SetAttribute("ClassDefinitionUID", IObject.ClassDefinitionUID)
        objLevelElement.SetAttribute("Name", IObject.Name)
        pobjParent.AppendChild(objLevelElement)

    End Sub

    ''' <summary>
    ''' Recurses to the parent before appending the parent's own level, so the highest non-root
    ''' ancestor is written first. It stops when the parent is the root, which is never written.
    ''' </summary>
    Private Sub GetNextLevelNode(ByVal pobjParent As System.Xml.XmlElement)

        If Not IObject.Interfaces.Contains("ISPFConfigurationTop") Then
            Dim objParent As ISPFConfigurationItem = GetParentConfig()
            If Not objParent.IObject.Interfaces.Contains("ISPFConfigurationTop") Then
                objParent.GetNextLevelNode(pobjParent)
                objParent.GetLevelNode(pobjParent)
            End If
        End If

    End Sub

    Public Function GetParentConfig() As ISPFConfigurationItem

        If Not IObject.Interfaces.Contains("ISPFConfigurationTop") Then
            Dim objEnd1 As IObject
            ' The client-expanded relationship is preferred, and the plain lookup is used only
            ' when it is absent.
            If Not IObject.GetEnd2Relationships.GetRel("SPFConfigurationTree", ExpandRelationSource.Client) Is Nothing Then
                objEnd1 = IObject.GetEnd2Relationships.GetRel("SPFConfigurationTree", ExpandRelationSource.Client).GetEnd1
            Else
                objEnd1 = IObject.GetEnd2Relationships.GetRel("SPFConfigurationTree").GetEnd1
            End If

            Return objEnd1.Interfaces("ISPFConfigurationItem")
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Walks up until it reaches the root and returns the node just below it. For C in a tree Top,
    ''' A, B, C this is A; for the root itself it is Nothing.
    ''' </summary>
    Public Function GetConfigurationLevel1() As ISPFConfigurationItem

        Dim objResult As ISPFConfigurationItem = Nothing
        Dim objTempLevel As ISPFConfigurationItem = Me
        Do Until objTempLevel.IObject.Interfaces.Contains("ISPFConfigurationTop")
            objResult = objTempLevel
            objTempLevel = objResult.GetParentConfig
        Loop
        Return objResult

    End Function

    ''' <summary>
    ''' Reuses a session configuration whose display text ends with this node's name: the create
    ''' configuration when creating, otherwise the first match among the multi-query configurations.
    ''' Failing that, it builds a new configuration from this node's XML path.
    ''' </summary>
    Public Function GetSPFConfiguration(ByVal pobjSPFSession As Administration.SPFSession, _
                                        ByVal pblnForCreate As Boolean) As Configuration.SPFConfiguration
        If pblnForCreate Then
            If pobjSPFSession.ConfigurationCreate.ConfigurationDisplay.EndsWith(IObject.Name) Then
                Return pobjSPFSession.ConfigurationCreate
            End If

        Else
            For Each objConfig As Configuration.SPFConfiguration In _
                                        pobjSPFSession.ConfigurationMultiQuery
                If objConfig.ConfigurationDisplay.EndsWith(IObject.Name) Then
                    Return objConfig
                End If
            Next
        End If

        Dim objConfigurationElement As System.Xml.XmlElement = _
            GetConfigurationNode(pblnForCreate)
        Dim objSPFConfiguration As New Configuration.SPFConfiguration(pobjSPFSession, objConfigurationElement)

        Return objSPFConfiguration

    End Function

    Public Function GetPropagatedRoleAssignments(ByVal pobjExpandRelationSource As ExpandRelationSource) As IObjectDictionary
        Dim objRoleAssignments As New ObjectDictionary(IObject.SPFSession)
        If Not GetParentConfig() Is Nothing Then
            ' Only ancestor assignments flagged SPFIncludeSubConfigurations reach this node. The
            ' recursion adds those from every higher ancestor and ends at the root, which has no
            ' parent.
            For Each objRoleAssignmenAndParent As IObject In GetParentConfig.IObject.GetEnd2Relationships.GetRels("SPFRoleAssignmentConfigItem", pobjExpandRelationSource).GetEnd1s
                If objRoleAssignmenAndParent.Interfaces("ISPFRoleAssignment").Properties("SPFIncludeSubConfigurations").ToBoolean = True Then
                    objRoleAssignments.Add(objRoleAssignmenAndParent)
                End If
            Next
            objRoleAssignments.AddRange(GetParentConfig.GetPropagatedRoleAssignments(pobjExpandRelationSource))
        End If
        Return objRoleAssignments
    End Function

    Public Function GetAllRoleAssignments(ByVal pobjExpandRelationSource As ExpandRelationSource) As IObjectDictionary
        Dim objRoleAssignments As IObjectDictionary = GetPropagatedRoleAssignments(pobjExpandRelationSource)
        ' The node's own assignments are added without checking the propagation flag.
        objRoleAssignments.AddRange(IObject.GetEnd2Relationships.GetRels("SPFRoleAssignmentConfigItem", pobjExpandRelationSource).GetEnd1s)
        Return objRoleAssignments
    End Function

#End Region

End Class
End Namespace
