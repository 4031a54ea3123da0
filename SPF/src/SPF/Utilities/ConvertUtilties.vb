Imports System.Globalization

Namespace SPF.Utilities

    ''' <summary>
    ''' Conversions of text to numbers.
    ''' </summary>
    Public Module ConvertUtilties

        ''' <summary>
        ''' Parses a number with the given styles and culture (the current culture when Nothing).
        ''' </summary>
        Public Function TryConvertStringToDouble(ByVal pstrValue As String, ByRef pdblResult As Double, ByVal pobjNumberStyles As NumberStyles, ByVal pobjCultureInfo As CultureInfo) As Boolean
            Return Double.TryParse(pstrValue, pobjNumberStyles, If(pobjCultureInfo, CultureInfo.CurrentCulture), pdblResult)
        End Function

    End Module

    ''' <summary>
    ''' Helpers for collections.
    ''' </summary>
    Public NotInheritable Class CollectionUtilities

        ''' <summary>
        ''' The type of a list's items: an array's element type, a generic list's type argument,
        ''' else the type of its first item (Nothing for an empty untyped list).
        ''' </summary>
        Public Shared Function GetItemType(ByVal pobjList As IList) As Type
            Dim lobjType As Type = pobjList.GetType()
            If lobjType.IsArray Then Return lobjType.GetElementType()
            Dim lobjGeneric As Type = lobjType.GetInterfaces().FirstOrDefault(Function(t) t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(IList(Of )))
            If lobjGeneric IsNot Nothing Then Return lobjGeneric.GetGenericArguments()(0)
            If pobjList.Count > 0 AndAlso pobjList(0) IsNot Nothing Then Return pobjList(0).GetType()
            Return Nothing
        End Function

    End Class

End Namespace
