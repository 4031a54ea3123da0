Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Constants

Namespace Schema.Interface
    ''' <summary>
    ''' Interface over a menu object, giving its name, sequence, parent menu, sub menus and menu
    ''' items.
    ''' </summary>
    Public Class ISPFMenu
        Inherits InterfaceBase

        ''' <summary>
        ''' Creates a new ISPFMenu interface.
        ''' </summary>        
        ''' <remarks>This interface is used to undertake driving activities within the core states of the client.</remarks>
        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("ISPFMenu", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

#Region "Properties"

        ''' <summary>
        ''' Retrieves the name of the object currently instantiated.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>The name of the ISPFMenu class is held by the object property.</remarks>
        Public ReadOnly Property Name() As String
            Get
                Return GetClass.IObject.Name
            End Get
        End Property

        ''' <summary>Gets or sets the SPFMenuSequence of the Menu</summary>
        Public Property SequenceNumber() As Integer
            Get
                Return Properties("SPFMenuSequence").ToInteger
            End Get
            Set(ByVal value As Integer)
                Properties("SPFMenuSequence").SetValue(value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Retrieves the parent ISPFMenu of this menu
        ''' </summary>
        ''' <remarks></remarks>
        Public Function GetParentMenu() As ISPFMenu
            ' This menu is End2 of SPFMenuParent and its parent is End1. GetSubMenus reads the
            ' same relationship from the End1 side.
            Dim lclsRel As IRel = Me.IObject.GetEnd2Relationships.GetRel("SPFMenuParent")
            If Not lclsRel Is Nothing Then Return lclsRel.GetEnd1.Interfaces("ISPFMenu")
            Return Nothing
        End Function

        ''' <summary>
        ''' Retrieve Sub Menus of a Menu
        ''' </summary>
        Public Function GetSubMenus() As IObjectDictionary
            Dim lclsRels As IRelDictionary = Me.IObject.GetEnd1Relationships.GetRels("SPFMenuParent")

            ' Returns Nothing when there is no relationship dictionary, so callers must check
            ' before iterating.
            If Not lclsRels Is Nothing Then
                ' Sub menus are ordered by the relationship's OrderValue, not by their
                ' SPFMenuSequence.
                lclsRels.Sort("IRel", "OrderValue")

                Return lclsRels.GetEnd2s
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Retrieve Menu Items of a Menu
        ''' </summary>
        Public Function GetMenuItems() As IObjectDictionary
            Dim lclsRels As IRelDictionary = Me.IObject.GetEnd1Relationships.GetRels("SPFMenuItems")

            If Not lclsRels Is Nothing Then
                ' Items are ordered by the SPFMenuItems relationship OrderValue, not by
                ' SPFMenuItemSequence. The result is Nothing when the dictionary is absent.
                lclsRels.Sort("IRel", "OrderValue")

                Return lclsRels.GetEnd2s
            Else
                Return Nothing
            End If
        End Function

    End Class
End Namespace
