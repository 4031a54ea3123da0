' Wraps an object's IPropertyType interface so that a property type can find the enumeration type
' it depends on. GetDependentPropertyType follows the object's enum-level and base-enum-list
' relationships. It gathers the sibling types that share the same base list and the same scoping
' interface, then picks the one a level above. OnGetIDefForScopedBy supplies that scoping
' interface by searching the session maps PropertiesScopedByUID and PropertiesInterfaceUID.
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model

Namespace Schema.Interface

    ''' <summary>
    ''' PropertyType
    ''' </summary>
    ''' <remarks></remarks>
    Public Class IPropertyType
        Inherits InterfaceBase

        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("IPropertyType", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

#Region " Properties "

        Public ReadOnly Property SPFSession() As Administration.SPFSession
            Get
                Return IObject.SPFSession
            End Get
        End Property

        ''' <summary>
        ''' Returns the parent enumeration type based upon the distance between dependent and base enumerations type lists as per EnumLevel value.
        ''' </summary>
        ''' <returns>If dependent relationship exists, returns IPropertyType</returns>
        ''' <remarks></remarks>
        Public Overridable Function GetDependentPropertyType() As IPropertyType

            Dim ParentEnumPropertyType As IPropertyType = Nothing
            Dim RelationshipDic = New SortedList

            ' Scoping interface of this type; only siblings with the same value are considered
            ' below.
            Dim strPropType As String = OnGetIDefForScopedBy(Me.IObject)

            'Checks if dependency exists for the said property
            Dim objRel_EdgeDefEnumLevel As IRel = Me.IObject.GetEnd1Relationships().GetRel("EdgeDefForEnumLevel", ExpandRelationSource.Client)
            If objRel_EdgeDefEnumLevel IsNot Nothing Then

                ' The level is the last character of UID2 parsed as an integer, so a UID2 ending
                ' in "3" gives level 3; a non-digit last character throws.
                Dim intEnumLevel As Integer = CType(objRel_EdgeDefEnumLevel.UID2.Substring(objRel_EdgeDefEnumLevel.UID2.Length - 1), Integer)
                ' This type is end 2 of the base-list relationship, so its end 1 is the base
                ' enumeration list item.
                Dim objRel_BaseEnumRelation As IRel = Me.IObject.GetEnd2Relationships.GetRel("BaseEnumListForEnumLevel", ExpandRelationSource.Client)

                If objRel_BaseEnumRelation IsNot Nothing Then
                    Dim objBaseEnumItem As IObject = objRel_BaseEnumRelation.GetEnd1
                    ' Every type hanging off the same base list, including this one.
                    Dim ocolPropertyTypes As IObjectDictionary = objBaseEnumItem.GetEnd1Relationships.GetRels("BaseEnumListForEnumLevel", ExpandRelationSource.Client).GetEnd2s()
                    Dim enumerator As IObjectEnumerator = ocolPropertyTypes.GetEnumerator()

                    Dim objEdgeDefEnumLevel As IObject, objRelEdgeDefEnumLevel As IRel
                    Dim intEnumLevelTmp As Integer

                    'Get all enumeration types to list except the enumeration type which set for the current property.
                    While enumerator.MoveNext()
                        objEdgeDefEnumLevel = enumerator.Value
                        objRelEdgeDefEnumLevel = objEdgeDefEnumLevel.GetEnd1Relationships.GetRel("EdgeDefForEnumLevel", ExpandRelationSource.Client)
                        intEnumLevelTmp = CInt(objRelEdgeDefEnumLevel.UID2.Substring(objRelEdgeDefEnumLevel.UID2.Length - 1))

                        'Get enumeration types which have the same scopedBy interface.
                        Dim strPropTypeTmp As String = OnGetIDefForScopedBy(objEdgeDefEnumLevel)
                        ' Keyed by level, so two same-scoped siblings on one level make Add throw.
                        If strPropTypeTmp = strPropType Then RelationshipDic.Add(intEnumLevelTmp, objEdgeDefEnumLevel)
                    End While
                    enumerator = Nothing

                    'Returns parent enumeration type based upon the distance between dependent and base enumerations as EnumLevel value.
                    If intEnumLevel <= 2 Then
                        ' Levels 1 and 2 depend directly on the base list itself.
                        ParentEnumPropertyType = CType(objBaseEnumItem.Interfaces("IPropertyType"), IPropertyType)
                    Else
                        ' For level 4 this takes the sibling at level 3; a missing level yields
                        ' Nothing, which the next check handles.
                        Dim objParentEnumItem As IObject = CType(RelationshipDic.Item(intEnumLevel - 1), IObject)
                        If objParentEnumItem IsNot Nothing Then
                            ParentEnumPropertyType = CType(objParentEnumItem.Interfaces("IPropertyType"), IPropertyType)
                        End If
                    End If
                End If
            End If

            Return ParentEnumPropertyType

        End Function

        ''' <summary>
        ''' Returns the interface UID of a property scoped by pobjItem, or "" when none is; if
        ''' several properties match, the last one found wins.
        ''' </summary>
        Private Function OnGetIDefForScopedBy(ByVal pobjItem As IObject) As String

            If pobjItem Is Nothing Then Throw New ArgumentException("Item passed in is nothing")

            Dim astrIDefScope As String = ""

            If Me.SPFSession.PropertiesScopedByUID.ContainsValue(pobjItem.UID) = True Then
                ' Keys are property UIDs and values are the UIDs of the property types that scope
                ' them.
                For Each kvp As KeyValuePair(Of String, String) In Me.SPFSession.PropertiesScopedByUID
                    If kvp.Value = pobjItem.UID Then
                        Dim strItemValue As String = kvp.Key
                        If Me.SPFSession.PropertiesScopedByUID.ContainsKey(strItemValue) Then
                            astrIDefScope = Me.SPFSession.PropertiesInterfaceUID(strItemValue)
                        End If
                    End If
                Next
            End If

            Return astrIDefScope

        End Function
#End Region 'Properties

    End Class


End Namespace
