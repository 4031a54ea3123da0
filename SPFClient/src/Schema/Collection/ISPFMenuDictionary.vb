' Wraps the object dictionary for menus. Add stores the menu's underlying IObject, and the UID and
' OBID lookups return that object's ISPFMenu interface, so callers put in and get back menus while
' the base collection holds plain objects.
Imports System.Windows.Forms
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Interface


Namespace Schema.Collection
    Public Class ISPFMenuDictionary
        Inherits ObjectDictionary



        Public Sub New(ByVal pobjSPFSession As SPFSession)

            MyBase.New(pobjSPFSession)

        End Sub

        Default Public Shadows ReadOnly Property Item(ByVal uid As String) As ISPFMenu
            Get

                Return DirectCast(MyBase.Item(uid).Interfaces("ISPFMenu"), ISPFMenu)
            End Get
        End Property

        Public Shadows ReadOnly Property ItemByOBID(ByVal obid As String) As ISPFMenu
            Get
                Return DirectCast(MyBase.ItemByObid(obid).Interfaces("ISPFMenu"), ISPFMenu)
            End Get
        End Property

        Public Overloads Sub Add(ByVal value As ISPFMenu)

            MyBase.Add(value.IObject)

        End Sub

        Public Function GetMenuControl(ByVal pobjStyle As Object) As ContainerControl

            Return Nothing

        End Function


    End Class

End Namespace
