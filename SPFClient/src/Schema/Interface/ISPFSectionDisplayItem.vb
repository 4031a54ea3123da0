' Exposes the relationship object that links a section to one of its display items, reading flags
' and form positions from the shared Properties collection. The IRel property views the same
' object as a relationship, whose end 1 is the owning section. SPFReadOnlyInd layers the section's
' access level and a runtime Dyn flag over the stored flag. SPFMandatoryInd lets a runtime Dyn
' flag override only a stored True. Setters write only the stored properties.
Imports SPF.Client.Schema.Model
Imports SPF.Client.Utilities

Namespace Schema.Interface

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' ISPFSectionDisplayItem
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Class ISPFSectionDisplayItem
        Inherits SPF.Client.Schema.Model.InterfaceBase

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets a reference to the
        ''' SPFSectionDisplayItem.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public ReadOnly Property IRel() As IRel
            Get
                ' Views the same underlying object through its IRel interface, giving access to
                ' the section at end 1.
                Return DirectCast(Me.IObject.Interfaces("IRel"), IRel)
            End Get
        End Property

#Region " Constructors "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' ISPFSectionDisplayItem
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Sub New(ByVal pobjParent As SPF.Client.Schema.Model.ClassBase)
            ' Registers this wrapper under the interface name "ISPFSectionDisplayItem".
            MyBase.New("ISPFSectionDisplayItem", pobjParent)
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
        ''' SPFMandatoryInd
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Property SPFMandatoryInd() As Boolean
            Get
                ' The Dyn value is consulted only when the stored flag is True, so it can relax a
                ' mandatory item but never make an optional one mandatory. Stored True with Dyn
                ' False gives False; stored False with Dyn True gives False.
                If Me.Properties("SPFMandatoryInd").ToBoolean AndAlso Me.Properties.Contains("DynMandatoryInd") Then
                    Return Me.Properties("DynMandatoryInd").ToBoolean
                End If

                Return Me.Properties("SPFMandatoryInd").ToBoolean
            End Get
            Set(ByVal pValue As Boolean)
                Me.Properties("SPFMandatoryInd").SetValue(pValue)
            End Set
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' SPFReadOnlyInd
        ''' </summary>
        ''' <remarks>
        '''   SPS-79: added check on the Section SPFAttributeLevelAccessControl guided by the SPFGUIAccessControl Workflow Rule.
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Property SPFReadOnlyInd() As Boolean
            Get
                'We need to guarantee that all display items contained in a read only section are displayed as read only too.
                Dim objSectionRel As IRel = Me.IRel
                ' Order of precedence: a section whose access level is "e1ReadOnly" forces True,
                ' then DynSectionDItemReadonlyInd if present, then the stored flag. Any lookup
                ' that yields Nothing skips the section check.
                If objSectionRel IsNot Nothing Then
                    Dim objSection As IObject = objSectionRel.GetEnd1()
                    If objSection IsNot Nothing Then
                        Dim objISPFSection As ISPFSection = DirectCast(objSection.Interfaces("ISPFSection"), ISPFSection)
                        ' Depends on ISPFSection.SPFAttributeLevelAccessControl, which returns a
                        ' runtime access level in place of the stored one when present and strips
                        ' any text after a colon.
                        If objISPFSection.SPFAttributeLevelAccessControl = "e1ReadOnly" Then
                            Return True
                        End If
                    End If
                End If

                If Me.Properties.Contains("DynSectionDItemReadonlyInd") Then  ' From  Section \ Workflow Rule
                    Return Me.Properties("DynSectionDItemReadonlyInd").ToBoolean
                End If
                Return Me.Properties("SPFReadOnlyInd").ToBoolean
            End Get
            Set(ByVal pValue As Boolean)
                ' Writes only the stored flag, so the section and Dyn checks above can still
                ' override it on read.
                Me.Properties("SPFReadOnlyInd").SetValue(pValue)
            End Set
        End Property

        Public Property SPFLeftCharPositionOnForm() As Integer
            Get
                ' Read through ToInteger on every access, and the setter writes the integer back
                ' unchanged.
                Return Me.Properties("SPFLeftCharPositionOnForm").ToInteger()
            End Get

            Set(ByVal value As Integer)
                Me.Properties("SPFLeftCharPositionOnForm").SetValue(value)
            End Set
        End Property

        Public Property SPFTopCharPositionOnForm() As Integer
            Get
                ' Same conversion as the left position, applied to the vertical coordinate.
                Return Me.Properties("SPFTopCharPositionOnForm").ToInteger()
            End Get

            Set(ByVal value As Integer)
                Me.Properties("SPFTopCharPositionOnForm").SetValue(value)
            End Set
        End Property


#End Region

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
