' Indexing by OBID fetches the stored object from the base object dictionary and returns its
' ISPFColumnItem interface instead of the raw object.
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Interface

Namespace Schema.Collection

    Public Class ISPFColumnItemDictionary
        Inherits Collection.ObjectDictionary

        Public Sub New(ByVal pobjSPFSession As SPFSession)

            MyBase.New(pobjSPFSession)

        End Sub

        Default Public Shadows ReadOnly Property Item(ByVal pstrOBID As String) As ISPFColumnItem
            Get
                Dim objCI As ISPFColumnItem = DirectCast(MyBase.Item(pstrOBID).Interfaces("ISPFColumnItem"), ISPFColumnItem)
                Return objCI
            End Get
        End Property


    End Class


End Namespace
