' Exposes a form section object through InterfaceBase: its properties are read from and written to
' the shared Properties collection, and its relationships are followed from the underlying
' IObject. Several getters check for a runtime property with a Dyn prefix first and fall back to
' the stored schema property, so a dynamic value overrides the configured one while setters only
' write the stored one. Codelist-style text such as "name:rest" is cut at the first colon before
' use. Relationship helpers follow SPFFormSection to the owning form, and SPFSectionDisplayItem
' and SPFSectionFormPurpose to the items and purposes at the far end.
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Utilities

Namespace Schema.Interface

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' ISPFSection
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Class ISPFSection

        Inherits SPF.Client.Schema.Model.InterfaceBase

        ''' <summary>
        ''' Values that SPFSectionCollapseBehaviour produces from the stored text of the collapse
        ''' property.
        ''' </summary>
        Public Enum SPFCollapseEnum
            INITIALLYEXPANDED
            INITIALLYCOLLAPSED
            AUTOINITIALLYEXPANDED
            AUTOINITIALLYCOLLAPSED
        End Enum

#Region " Constructors "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' ISPFSection
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Sub New(ByVal pobjParent As SPF.Client.Schema.Model.ClassBase)
            ' Registers this wrapper under the interface name "ISPFSection" on the parent class
            ' object.
            MyBase.New("ISPFSection", pobjParent)
        End Sub

#End Region

#Region " Initialise properties "
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Initialises the properties collection for the interface.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Protected Overrides Sub OnInitialiseProperties()
        End Sub
#End Region

#Region " Properties "

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' SPFBoolVisible
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' <history>
		''' </history>
		''' -----------------------------------------------------------------------------
		Public Property SPFBoolVisible() As Boolean
			Get
				' The stored value is converted with ToBoolean on each read.
				Return Properties("SPFBoolVisible").ToBoolean()
			End Get
			Set(ByVal pValue As Boolean)
				Properties("SPFBoolVisible").SetValue(pValue)
			End Set
		End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' SPFAttributeLevelAccessControl
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Property SPFAttributeLevelAccessControl() As String
            Get
                ' A runtime DynNewSectionAccessLevel value takes precedence and is returned as its
                ' display string, while the stored value below is returned as raw text.
                If Me.Properties.Contains("DynNewSectionAccessLevel") Then

                    Return Me.Properties("DynNewSectionAccessLevel").ToDisplayString()

                Else

                    If Not Me.Properties("SPFAttributeLevelAccessControl") Is Nothing Then

                        Dim strPropValue As String = Me.Properties("SPFAttributeLevelAccessControl").ToString
                        ' An empty value or one without a colon is returned unchanged. Otherwise
                        ' only the part before the first colon is kept, so "e1ReadOnly:Read only"
                        ' becomes "e1ReadOnly", the exact text ISPFSectionDisplayItem compares
                        ' against.
                        If strPropValue = "" OrElse strPropValue.IndexOf(":") = -1 Then
                            Return strPropValue
                        Else
                            Return strPropValue.Substring(0, strPropValue.IndexOf(":"))
                        End If
                    Else
                        ' Returns an empty string rather than Nothing when the property is absent.
                        Return ""
                    End If

                End If
            End Get

            Set(ByVal pValue As String)
                ' Writes only the stored property, so if DynNewSectionAccessLevel is present the
                ' getter keeps returning that instead.
                Me.Properties("SPFAttributeLevelAccessControl").SetValue(pValue)
            End Set

        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' SPFComplexLevel
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Property SPFComplexLevel() As String
            Get
                ' The runtime DynNewSectionComplexLevel is returned as raw text, while the stored
                ' fallback uses its display string.
                If Me.Properties.Contains("DynNewSectionComplexLevel") Then
                    Return Me.Properties("DynNewSectionComplexLevel").ToString()
                Else
                    Return Me.Properties("SPFComplexLevel").ToDisplayString()
                End If
            End Get
            Set(ByVal pValue As String)
                ' Only the stored property changes; a present Dyn value still wins on read.
                Me.Properties("SPFComplexLevel").SetValue(pValue)
            End Set
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' SPFSectionCollapseBehaviour
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public ReadOnly Property SPFSectionCollapseBehaviour() As SPFCollapseEnum
            Get
                ' Default used when the property is absent, giving INITIALLYEXPANDED.
                Dim eCollapseBehav As String = "e1InitiallyExpanded"

                If Me.Properties.Contains("SPFSectionCollapseBehaviour") Then
                    eCollapseBehav = Me.Properties("SPFSectionCollapseBehaviour").ToString
                End If

                ' Drops any text after the first colon, so "e1InitiallyCollapsed:Collapsed"
                ' matches the "e1InitiallyCollapsed" case.
                If eCollapseBehav.Contains(":") Then
                    eCollapseBehav = eCollapseBehav.Substring(0, eCollapseBehav.IndexOf(":"c))
                End If

                Select Case eCollapseBehav
                    Case "e1InitiallyExpanded"
                        Return SPFCollapseEnum.INITIALLYEXPANDED
                    Case "e1InitiallyCollapsed"
                        Return SPFCollapseEnum.INITIALLYCOLLAPSED
                    Case "e1AutoInitiallyExpanded"
                        'This value is for future use. It should be treated as INITIALLYEXPANDED by now.
                        Return SPFCollapseEnum.AUTOINITIALLYEXPANDED
                    Case "e1AutoInitiallyCollapsed"
                        'This value is for future use. It should be treated as INITIALLYCOLLAPSED by now.
                        Return SPFCollapseEnum.AUTOINITIALLYCOLLAPSED
                    ' Any unrecognised value, including an empty one, falls back to
                    ' INITIALLYEXPANDED.
                    Case Else
                        Return SPFCollapseEnum.INITIALLYEXPANDED
                End Select

            End Get
            
        End Property

		Public Property SPFLocateInTab() As String
			Get
				Dim val As String = String.Empty

				' An absent property yields String.Empty.
				If Me.Properties.Contains("SPFLocateInTab") Then
					val = Me.Properties("SPFLocateInTab").ToString
					' A leading "#" marks a numeric resource id: "#1234" passes 1234 through CInt
					' to SPFResources.GetString. A non-numeric remainder makes CInt throw.
					If val.StartsWith("#") Then
						val = SPF.Client.Resources.SPFResources.GetString(CInt(val.Substring(1)))
					End If
				End If

				Return val
			End Get
			Set(ByVal pValue As String)
				Me.Properties("SPFLocateInTab").SetValue(pValue)
			End Set
		End Property
#End Region

#Region " GetForm() "
		''' -----------------------------------------------------------------------------
		''' <summary>
		''' GetForm
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' <history>
		''' </history>
		''' -----------------------------------------------------------------------------
		Public Function GetForm() As ISPFForm
			' The section sits at end 2 of SPFFormSection, so the form is found at end 1. Nothing
			' is returned when the relationship is missing.
			Dim objForm As IRel = Me.IObject.GetEnd2Relationships.GetRel("SPFFormSection")
			If objForm IsNot Nothing Then
				Return DirectCast(objForm.GetEnd1().Interfaces("SPFForm"), ISPFForm)
			End If
			Return Nothing
		End Function
#End Region

#Region " GetDisplayItems() "
		''' -----------------------------------------------------------------------------
		''' <summary>
		''' GetDisplayItems
		''' </summary>
		''' <remarks>
		''' This will retrieve the display items from the section.
		''' </remarks>
		''' <history>
		''' </history>
		''' -----------------------------------------------------------------------------
		Public Function GetDisplayItems() As IObjectDictionary
			' Returns the display item objects themselves, the end-2 objects of
			' SPFSectionDisplayItem.
			Return Me.IObject.GetEnd1Relationships.GetRels("SPFSectionDisplayItem").GetEnd2s
		End Function
#End Region

#Region " GetSectionDisplayItems() "
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' GetDisplayItems
        ''' </summary>
        ''' <remarks>
        ''' This will retrieve the display items from the section.
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Function GetSectionDisplayItems() As IRelDictionary
            ' Returns the SPFSectionDisplayItem relationships rather than their far ends, so
            ' callers can reach relationship-level data such as ISPFSectionDisplayItem.
            Return Me.IObject.GetEnd1Relationships.GetRels("SPFSectionDisplayItem")
        End Function
#End Region

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' GetFormPurposes
        ''' </summary>
        ''' <remarks>
        ''' This will retrieve the form purpose that are relevant to the section.
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Function GetFormPurposes() As IObjectDictionary
            ' Returns the end-2 objects of SPFSectionFormPurpose.
            Return Me.IObject.GetEnd1Relationships.GetRels("SPFSectionFormPurpose").GetEnd2s
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' GetFormPurposes
        ''' </summary>
        ''' <remarks>
        ''' This will retrieve the form purpose that are relevant to the section.
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Function GetSectionFormPurposes() As IRelDictionary
            ' Same relationships as GetFormPurposes, but without resolving them to their end-2
            ' objects.
            Return Me.IObject.GetEnd1Relationships.GetRels("SPFSectionFormPurpose")
        End Function

#Region " GetNodeText() "

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' GetNodeText() 
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' <history>
		''' </history>
		''' -----------------------------------------------------------------------------
		Public Function GetNodeText() As String
			' Always returns Nothing.
			Return DirectCast(Nothing, String)
		End Function
#End Region


    End Class

End Namespace
