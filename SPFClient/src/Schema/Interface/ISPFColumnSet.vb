' Reads the column items of a column set through its SPFColumnSetColumnItem relationships and
' turns them into ordered column headers. GetColumnItemRels does the core work: it fetches the
' client-expanded relationships, drops those flagged as disabled for view or edit, and sorts the
' rest by order value. GetColumnItems takes their end-2 objects, and GetColumnHeaders pairs each
' item with its per-set relationship settings. The sort check and the dynamic-value resolution
' scan the unfiltered relationships.
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model

Namespace Schema.Interface
Public Class ISPFColumnSet
    Inherits InterfaceBase

    Public Sub New(ByVal pobjParent As ClassBase)
        MyBase.New("ISPFColumnSet", pobjParent)
    End Sub

    Protected Overrides Sub OnInitialiseProperties()

    End Sub

    ''' <summary>
    ''' Uses the view filter, SPFDisableForView.
    ''' </summary>
    Public Function GetColumnItems() As Collection.ISPFColumnItemDictionary
        Return GetColumnItems(False)
    End Function

    Public Function GetColumnItems(ByVal pblnForEdit As Boolean) As Collection.ISPFColumnItemDictionary
        Dim objRels As IRelDictionary = GetColumnItemRels(pblnForEdit)
        Return objRels.GetEnd2s(New Collection.ISPFColumnItemDictionary(IObject.SPFSession))
    End Function

    Public Function GetColumnItemRels(ByVal pblnForEdit As Boolean) As Collection.IRelDictionary
        Dim objRels As IRelDictionary = IObject.GetEnd1Relationships.GetRels("SPFColumnSetColumnItem", ExpandRelationSource.Client)

        ' An item is excluded only when its relationship carries the ISPFColumnSetColumnItem
        ' interface, has the chosen disable property, and that property is True. A missing
        ' property keeps the item.
        Dim strDisablePropertyName As String = "SPFDisableForView"
        If pblnForEdit = True Then
            strDisablePropertyName = "SPFDisableForEdit"
        End If

        Dim objColumnItemsToRemove As New Collection.ObjectDictionary(IObject.SPFSession)
        Dim objColumnItemRel As Collection.IObjectEnumerator = objRels.GetEnumerator
        While objColumnItemRel.MoveNext
            If objColumnItemRel.Value.Interfaces.Contains("ISPFColumnSetColumnItem") Then
                If objColumnItemRel.Value.Interfaces("ISPFColumnSetColumnItem").Properties.Contains(strDisablePropertyName) Then
                    If objColumnItemRel.Value.Interfaces("ISPFColumnSetColumnItem").Properties(strDisablePropertyName).ToBoolean Then
                        objColumnItemsToRemove.Add(objColumnItemRel.Value)
                    End If
                End If
            End If
        End While
        ' Removal happens in a second pass so objRels is not changed while its own enumerator is
        ' still walking it.
        Dim objColumnItemToRemove As Collection.IObjectEnumerator = objColumnItemsToRemove.GetEnumerator
        While objColumnItemToRemove.MoveNext
            objRels.Remove(objColumnItemToRemove.Value)
        End While

        ' Sorting comes after removal and uses the OrderValue property of the IRel interface; this
        ' fixes the order of the returned items and therefore of the headers.
        objRels.Sort("IRel", "OrderValue")
        Return objRels
    End Function

    Public Function GetColumnHeaders() As Forms.ColumnHeader()
        Dim objColumnItems As ISPFColumnItemDictionary = GetColumnItems()
        ' The upper bound is Count - 1, so an empty set gives a zero-length array (bound -1)
        ' rather than an error.
        Dim objColumnHeaders As Forms.ColumnHeader() = _
                    New Forms.ColumnHeader(objColumnItems.Count - 1) {}

        Dim intIndex As Integer = 0
        Dim objColumnItem As Collection.IObjectEnumerator = objColumnItems.GetEnumerator
        While objColumnItem.MoveNext
            Dim objISPFColumnItem As ISPFColumnItem = objColumnItem.Value.Interfaces("ISPFColumnItem")
            ' The relationship that links this set's UID to the item is fetched from the item's
            ' end-2 side, because per-set settings such as size and sequence live on that
            ' relationship object, not on the item.
            Dim objIRel As IRel = objISPFColumnItem.IObject.GetEnd2Relationships.GetRel(IObject.UID, "SPFColumnSetColumnItem", objISPFColumnItem.IObject.UID)
            Dim objISPFColumnSetColumnItem As ISPFColumnSetColumnItem = objIRel.IObject.Interfaces("ISPFColumnSetColumnItem")
            objColumnHeaders(intIndex) = New Forms.ColumnHeader(objISPFColumnItem, objISPFColumnSetColumnItem)
            intIndex += 1
        End While
        If objColumnHeaders.Length > 0 Then

            ' Only the last header's width is overridden, and only when there is at least one
            ' header.
            objColumnHeaders(objColumnHeaders.Length - 1).Width = -2
        End If
        Return objColumnHeaders
    End Function

    ''' <summary>
    ''' Returns True as soon as any relationship has a sort sequence above zero; items without
    ''' SPFSortSequence count as 0. Disabled items are not filtered out here.
    ''' </summary>
    Public Function IsSortingConfigured() As Boolean
        Dim blnSorted As Boolean = False
        Dim objRels As IRelDictionary = IObject.GetEnd1Relationships.GetRels("SPFColumnSetColumnItem", ExpandRelationSource.Client)
        Dim objColumnItemRel As Collection.IObjectEnumerator = objRels.GetEnumerator
        While objColumnItemRel.MoveNext
            Dim objColumnSetColumnItem As ISPFColumnSetColumnItem = objColumnItemRel.Value.Interfaces("ISPFColumnSetColumnItem")
            If objColumnSetColumnItem.SPFSortSequence > 0 Then
                blnSorted = True
                Exit While
            End If
        End While
        Return blnSorted
    End Function

    ''' <summary>
    ''' Recognised tokens such as "$USER" or any "ENV."-prefixed value in a column's default create
    ''' value are replaced in place when the session already caches them. Uncached tokens are
    ''' gathered once each and passed to the session in a single request, and those items keep their
    ''' token text during this call.
    ''' </summary>
    Public Sub ResolveDynamicValues()
        Dim lstDynamicValues As New System.Collections.Generic.List(Of String)
        Dim objRels As IRelDictionary = IObject.GetEnd1Relationships.GetRels("SPFColumnSetColumnItem", ExpandRelationSource.Client)
        Dim objColumnItemRel As Collection.IObjectEnumerator = objRels.GetEnumerator
        While objColumnItemRel.MoveNext
            Dim objColumnSetColumnItem As ISPFColumnSetColumnItem = objColumnItemRel.Value.Interfaces("ISPFColumnSetColumnItem")
            If Not String.IsNullOrWhiteSpace(objColumnSetColumnItem.SPFCellDefaultCreateValue) Then
                If objColumnSetColumnItem.SPFCellDefaultCreateValue.StartsWith("ENV.") OrElse
                        objColumnSetColumnItem.SPFCellDefaultCreateValue = "$USER" OrElse
                        objColumnSetColumnItem.SPFCellDefaultCreateValue = "GUID" OrElse
                        objColumnSetColumnItem.SPFCellDefaultCreateValue = "$PLANT" OrElse
                        objColumnSetColumnItem.SPFCellDefaultCreateValue = "CURRENTCONFIG" OrElse
                        objColumnSetColumnItem.SPFCellDefaultCreateValue = "CONFIGLEVEL" OrElse
                        objColumnSetColumnItem.SPFCellDefaultCreateValue = "CURRENTQUERYCONFIG" Then
                    If IObject.SPFSession.DynamicValues.ContainsKey(objColumnSetColumnItem.SPFCellDefaultCreateValue) Then
                        objColumnSetColumnItem.SPFCellDefaultCreateValue = IObject.SPFSession.DynamicValues(objColumnSetColumnItem.SPFCellDefaultCreateValue)
                    Else
                        If Not lstDynamicValues.Contains(objColumnSetColumnItem.SPFCellDefaultCreateValue) Then
                            lstDynamicValues.Add(objColumnSetColumnItem.SPFCellDefaultCreateValue)
                        End If
                    End If
                End If
            End If
        End While
        If lstDynamicValues.Count > 0 Then
            IObject.SPFSession.ResolveDynamicValues(lstDynamicValues)
        End If
    End Sub

End Class
End Namespace
