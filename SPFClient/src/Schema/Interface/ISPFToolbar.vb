' Exposes a toolbar entry object through InterfaceBase. Each property maps to the entry of the
' same name in the shared Properties collection, with string getters going through
' GetPropertyDisplayString and setters storing raw values. GetMethod follows the
' SPFGUIAccessControlMethod relationship from this object to the method at its far end.
Imports SPF.Client.Schema.Model

Namespace Schema.Interface

Public Class ISPFToolbar
    Inherits SPF.Client.Schema.Model.InterfaceBase

#Region " Constructors "

    Public Sub New(ByVal pobjParent As ClassBase)
        ' Registers this wrapper under the interface name "ISPFToolbar".
        MyBase.New("ISPFToolbar", pobjParent)
    End Sub

#End Region

#Region " Initialise properties "
    Protected Overrides Sub OnInitialiseProperties()
    End Sub
#End Region

#Region " Properties "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SPFToolbarIcon
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Property SPFToolbarIcon() As String
        Get
            ' The getter returns the display form through GetPropertyDisplayString, while the
            ' setter stores the raw value, so a read may differ from what was written.
            Return GetPropertyDisplayString("SPFToolbarIcon")
        End Get
        Set(ByVal pValue As String)
            Me.Properties("SPFToolbarIcon").SetValue(pValue)
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SPFToolbarSeparator
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Property SPFToolbarSeparator() As Boolean
        Get
            ' Converted with ToBoolean on each read.
            Return Me.Properties("SPFToolbarSeparator").ToBoolean()
        End Get
        Set(ByVal pValue As Boolean)
            Me.Properties("SPFToolbarSeparator").SetValue(pValue)
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SPFToolbarSequence
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Property SPFToolbarSequence() As Integer
        Get
            ' Converted with ToInteger on each read. Setting it changes only the stored value.
            Return Me.Properties("SPFToolbarSequence").ToInteger()
        End Get
        Set(ByVal pValue As Integer)
            Me.Properties("SPFToolbarSequence").SetValue(pValue)
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SPFToolbarToolTipText
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Property SPFToolbarToolTipText() As String
        Get
            ' Like the icon, the read value is the display form of the stored text.
            Return GetPropertyDisplayString("SPFToolbarToolTipText")
        End Get
        Set(ByVal pValue As String)
            Me.Properties("SPFToolbarToolTipText").SetValue(pValue)
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' GetMethod
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetMethod() As ISPFMethod
        ' Looks only at relationships expanded on the client, with this object at end 1. There is
        ' no fallback to the server source here.
        Dim objISPFSPFGUIAccessControlMethod As SPF.Client.Schema.Interface.IRel = _
              Me.IObject.GetEnd1Relationships.GetRel("SPFGUIAccessControlMethod", SPF.Client.Schema.Collection.ExpandRelationSource.Client)

        ' Returns Nothing when no such relationship is found. Otherwise the end-2 object is cast
        ' to ISPFMethod.
        If Not objISPFSPFGUIAccessControlMethod Is Nothing Then
            Return DirectCast(objISPFSPFGUIAccessControlMethod.GetEnd2().Interfaces("ISPFMethod"), ISPFMethod)
        End If

        Return Nothing
    End Function
#End Region

End Class

End Namespace
