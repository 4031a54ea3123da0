' Describes one column of a column set and computes the text that column shows for a given source
' object. GetItemForDisplay reads the property named by SPFCIPropertyDefUID. It reads that
' property from the source itself, or, when SPFCIEdgeDefUID is set, from the objects reached along
' that edge. GetPropertyFromObj does each lookup by searching every interface of an object for a
' property with that definition UID.
Imports SPF.Client.Schema.Model
Imports SPF.SmartComponentModel

Namespace Schema.Interface
Public Class ISPFColumnItem
    Inherits InterfaceBase

    Private mobjColumnHeader As Forms.ColumnHeader


    Public Sub New(ByVal pobjParent As ClassBase)
        MyBase.New("ISPFColumnItem", pobjParent)
    End Sub

    Protected Overrides Sub OnInitialiseProperties()

    End Sub

    Public Property SPFCIGraphEdgeAlias() As String
        Get
            Return Properties("SPFCIGraphEdgeAlias").ToString
        End Get
        Set(value As String)
            Properties("SPFCIGraphEdgeAlias").SetValue(value)
        End Set
    End Property

    Public Property SPFCIEdgeDefUID() As String
        Get
            Return Properties("SPFCIEdgeDefUID").ToString
        End Get
        Set(value As String)
            Properties("SPFCIEdgeDefUID").SetValue(value)
        End Set
    End Property

    Public Property SPFCIGraphEdgeName() As String
        Get
            Return Properties("SPFCIGraphEdgeName").ToString
        End Get
        Set(value As String)
            Properties("SPFCIGraphEdgeName").SetValue(value)
        End Set
    End Property

    Public Property SPFCIPropertyDefUID() As String
        Get
            Return Properties("SPFCIPropertyDefUID").ToString
        End Get
        Set(value As String)
            Properties("SPFCIPropertyDefUID").SetValue(value)
        End Set
    End Property

    Public Property SPFCIDynamicItem() As Boolean
        Get
            Return Properties("SPFCIDynamicItem").ToBoolean
        End Get
        Set(value As Boolean)
            Properties("SPFCIDynamicItem").SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' This overload passes no query configuration, so the "QUERYCONFIG" fallback below yields an
    ''' empty string.
    ''' </summary>
    Public Function GetItemForDisplay(ByVal pobjSource As IObject) As String
        Return GetItemForDisplay(pobjSource, Nothing)
    End Function

    Public Function GetItemForDisplay(ByVal pobjSource As IObject, ByVal pobjQueryConfig As Configuration.SPFConfiguration) As String
        Dim strResult As String = String.Empty
        Dim objdePropertyValue As Model.Property = Nothing
        ' With no edge the property is read directly from the source. If the source lacks that
        ' property and the column names "QUERYCONFIG" in any letter case, the display text of the
        ' supplied query configuration is used instead.
        If SPFCIEdgeDefUID Is Nothing OrElse SPFCIEdgeDefUID = "" Then
            objdePropertyValue = GetPropertyFromObj(pobjSource, SPFCIPropertyDefUID)
            If Not objdePropertyValue Is Nothing Then
                strResult = objdePropertyValue.DisplayValue
            Else
                If SPFCIPropertyDefUID.ToUpper = "QUERYCONFIG" AndAlso Not pobjQueryConfig Is Nothing Then
                    strResult = pobjQueryConfig.ConfigurationDisplay
                Else
                    strResult = ""
                End If
            End If
        Else
            ' An edge definition containing "->" is handed whole to GetRelatedAttribute, and the
            ' DisplayValue of its result becomes the cell text.
            If SPFCIEdgeDefUID.Contains("->") Then
                strResult = pobjSource.GetRelatedAttribute(SPFCIEdgeDefUID).DisplayValue
            Else
                ' The call with True is tried first, and the plain call is used only when the
                ' first finds nothing, so results from the first form take precedence.
                Dim objComponents As ISmartComponentCollection = pobjSource.GetRelatedSmartComponents(SPFCIEdgeDefUID, True)
                If objComponents.Count = 0 Then
                    objComponents = pobjSource.GetRelatedSmartComponents(SPFCIEdgeDefUID)
                End If
                If objComponents.Count = 0 Then
                    strResult = ""

                ElseIf objComponents.Count = 1 Then
                    objdePropertyValue = GetPropertyFromObj(objComponents(0), SPFCIPropertyDefUID)
                    If objdePropertyValue Is Nothing Then
                        strResult = ""
                    Else
                        strResult = objdePropertyValue.DisplayValue
                    End If

                Else
                    ' Several related objects are joined with commas, and an object lacking the
                    ' property contributes an empty slot; the trailing comma is cut afterwards.
                    ' For example, values "A", none and "C" give "A,,C".
                    For Each ssc As DictionaryEntry In objComponents
                        objdePropertyValue = GetPropertyFromObj(ssc.Value, SPFCIPropertyDefUID)
                        If objdePropertyValue Is Nothing Then
                            strResult &= ","
                        Else
                            strResult &= objdePropertyValue.DisplayValue & ","
                        End If
                    Next
                    strResult = strResult.Substring(0, strResult.Length - 1)
                End If
            End If
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Returns the first match in interface order, so when two interfaces carry the same property
    ''' definition the earlier one wins; it returns Nothing when none match.
    ''' </summary>
    Private Overloads Function GetPropertyFromObj(ByVal pobjSource As IObject, _
                                                                    ByVal pstrPropertyName As String) As Model.Property
        For Each objInterface As Model.IInterface In pobjSource.Interfaces
            For Each objProperty As Model.Property In objInterface.Properties
                If objProperty.PropertyDefinitionUID = pstrPropertyName Then
                    Return objProperty
                End If
            Next
        Next
        Return Nothing
    End Function

End Class
End Namespace
