' Represents one column of a report view definition. Its name, edge, label, sort, prompt, output
' and type settings are kept in the property bag, while its criteria and its owning view
' definition are held in fields. Several setters mark the matching attribute read-only right after
' writing the value. GetPicklist depends on SetViewDef having been called, because it reads the
' picklist XML that the owning IViewDef loaded from the server.
Imports SPF.Client.Schema.Collection
Namespace Schema.Interface
    Public Class IViewDefDetail
        Inherits SPF.Client.Schema.Model.InterfaceBase

        Private mobjSPFSession As SPF.Client.Administration.SPFSession
        ''' <summary>
        ''' Created with the session on the first read of Criteria, so that property never returns
        ''' Nothing.
        ''' </summary>
        Private mobjCriteriaCollection As IViewDefDetCritCollection
        ''' <summary>
        ''' Owning view definition, set only through SetViewDef; GetPicklist returns Nothing until
        ''' it is set.
        ''' </summary>
        Private mobjViewDef As IViewDef

        Public Sub New(ByVal pobjParent As SPF.Client.Schema.Model.ClassBase)
            MyBase.New("IViewDefDetail", pobjParent)

        End Sub

        Protected Overrides Sub OnInitialiseProperties()
        End Sub

        Public Property PicklistName As String
            Get
                Return Properties("PicklistName").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("PicklistName").SetValue(value)
            End Set
        End Property
        Public Property PropertyName As String
            Get
                Return Properties("PropertyName").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("PropertyName").SetValue(value)
            End Set
        End Property
        Public Property EdgeDefName As String
            Get
                Return Properties("EdgeDefName").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("EdgeDefName").SetValue(value)
                ' Marks the attribute read-only after writing it; InputCriteria, SortType, Prompt
                ' and DisplayIndicator follow the same pattern.
                Me.IObject.Attributes("EdgeDefName").IsReadOnly = True
            End Set
        End Property
        Public Property DisplayAs As String
            Get
                Return Properties("DisplayAs").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("DisplayAs").SetValue(value)
            End Set
        End Property
        Public Property SortSequence As Integer
            Get
                Return Properties("SortSequence").ToInteger
            End Get
            Set(ByVal value As Integer)
                Properties("SortSequence").SetValue(value)
                ' Scopes the property as an integer after each write; unlike the locking setters,
                ' this one leaves the attribute editable.
                Properties("SortSequence").ScopedBy = SPF.Client.Schema.Model.ScopedByTypes.Integer
            End Set
        End Property
        Public Property InputCriteria As String
            Get
                Return Properties("InputCriteria").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("InputCriteria").SetValue(value)
                Me.IObject.Attributes("InputCriteria").IsReadOnly = True
            End Set
        End Property
        Public Property SortType As String
            Get
                Return Properties("SortType").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("SortType").SetValue(value)
                Me.IObject.Attributes("SortType").IsReadOnly = True
            End Set
        End Property
        Public ReadOnly Property Criteria As IViewDefDetCritCollection
            Get
                If Not Me.mobjCriteriaCollection Is Nothing Then
                    Return Me.mobjCriteriaCollection
                Else
                    Me.mobjCriteriaCollection = New IViewDefDetCritCollection(Me.GetClass.SPFSession)
                    Return Me.mobjCriteriaCollection
                End If
            End Get
        End Property

        Public Property Prompt As Boolean
            Get
                Return Properties("Prompt").ToBoolean
            End Get
            Set(ByVal value As Boolean)
                Properties("Prompt").SetValue(value)
                Me.IObject.Attributes("Prompt").IsReadOnly = True
            End Set
        End Property
        Public Property DisplayIndicator As Boolean
            Get
                Return Properties("DisplayIndicator").ToBoolean
            End Get
            Set(ByVal value As Boolean)
                Properties("DisplayIndicator").SetValue(value)
                Me.IObject.Attributes("DisplayIndicator").IsReadOnly = True
            End Set
        End Property

        Public Property PropertyType As String
            Get
                Return Properties("PropertyType").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("PropertyType").SetValue(value)
            End Set
        End Property

        Public Property InterfaceObject As String
            Get
                Return Properties("InterfaceObject").ToDisplayString
            End Get
            Set(ByVal value As String)
                Properties("InterfaceObject").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Finds the Picklist child whose name attribute equals PicklistName in the owner's
        ''' PICKLISTS node, and returns each child's name attribute in document order. Returns
        ''' Nothing when no owner is set, the owner has no picklist node, or no picklist has that
        ''' name; a picklist with no children gives an empty list.
        ''' </summary>
        Public Function GetPicklist() As System.Collections.ArrayList
            If mobjViewDef Is Nothing Then
                Return Nothing
            End If
            If mobjViewDef.PicklistNode Is Nothing Then
                Return Nothing
            End If
            Dim lxmlElement As System.Xml.XmlElement = DirectCast(mobjViewDef.PicklistNode, System.Xml.XmlElement)
            Dim lnodItem As System.Xml.XmlNode = lxmlElement.SelectSingleNode("Picklist[@name='" & Me.PicklistName & "']")
            If lnodItem Is Nothing Then
                Return Nothing
            End If
            Dim lxmlItems As System.Xml.XmlNodeList = lnodItem.ChildNodes
            Dim larrPicklist As New System.Collections.ArrayList
            If lxmlItems.Count > 0 Then
                For Each lxmlItem As System.Xml.XmlElement In lxmlItems
                    Dim lstrLabel As String = lxmlItem.GetAttribute("name")
                    larrPicklist.Add(lstrLabel)
                Next
            Else
            End If
            Return larrPicklist
        End Function

        ''' <summary>
        ''' Stores the owner reference that GetPicklist reads; it must be set before a picklist is
        ''' requested.
        ''' </summary>
        Public Sub SetViewDef(ByVal value As IViewDef)
            mobjViewDef = value
        End Sub

        Public Function GetViewDef() As IViewDef
            Return mobjViewDef
        End Function

    End Class

End Namespace
