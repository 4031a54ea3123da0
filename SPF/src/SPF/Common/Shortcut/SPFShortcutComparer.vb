' Orders and equates shortcut objects for sorting and hashed collections, through both the
' non-generic and generic comparer interfaces. The Object overloads sort out Nothing and
' non-shortcut arguments, then defer to the typed overloads. All paths therefore end in the same
' six-field ordinal comparison. Equals is defined as Compare returning 0, and GetHashCode defers
' to the shortcut's own GetHashCode, which hashes those same fields.
Namespace SPF.Common.Shortcut

    Public Class SPFShortcutComparer
        Implements System.Collections.IComparer, Collections.Generic.IComparer(Of ISPFShortcut)
        Implements System.Collections.IEqualityComparer, System.Collections.Generic.IEqualityComparer(Of ISPFShortcut)

#Region "methods..."

#Region "IEqualityComparer..."

        ''' <summary>
        ''' Nothing and any object that is not a shortcut hash to 0.
        ''' </summary>
        Public Overloads Function GetHashCode(ByVal pobjObject As Object) As Integer _
             Implements System.Collections.IEqualityComparer.GetHashCode

            Dim lintHashCode As Integer = 0

            If pobjObject IsNot Nothing AndAlso
               TypeOf pobjObject Is ISPFShortcut Then

                lintHashCode = GetHashCode(CType(pobjObject, ISPFShortcut))

            End If

            GetHashCode = lintHashCode

        End Function

        Public Overloads Function GetHashCode(ByVal pobjObject As ISPFShortcut) As Integer Implements _
             System.Collections.Generic.IEqualityComparer(Of ISPFShortcut).GetHashCode

            Dim lintHashCode As Integer = 0

            If pobjObject IsNot Nothing Then

                lintHashCode = pobjObject.GetHashCode

            End If

            GetHashCode = lintHashCode

        End Function

        Public Overloads Function Equals(ByVal pobjItemX As Object, ByVal pobjItemY As Object) As Boolean _
             Implements System.Collections.IEqualityComparer.Equals

            Equals = (Compare(pobjItemX, pobjItemY) = 0)

        End Function

        Public Overloads Function Equals(ByVal pobjItemX As ISPFShortcut, ByVal pobjItemY As ISPFShortcut) As Boolean _
             Implements System.Collections.Generic.IEqualityComparer(Of ISPFShortcut).Equals

            Equals = (Compare(pobjItemX, pobjItemY) = 0)

        End Function

#End Region

        ''' <summary>
        ''' Nothing sorts before anything, and a shortcut sorts after any non-shortcut. For example,
        ''' Compare(Nothing, s) is -1 and Compare(s, "text") is 1.
        ''' </summary>
        Public Overloads Function Compare(ByVal pobjItemX As Object, ByVal pobjItemY As Object) As Integer _
             Implements System.Collections.IComparer.Compare

            Compare = -1

            If pobjItemX Is Nothing AndAlso pobjItemY Is Nothing Then

                Compare = 0

            ElseIf pobjItemX Is Nothing Then

                Compare = -1

            ElseIf pobjItemY Is Nothing Then

                Compare = 1

            ElseIf Not TypeOf pobjItemY Is ISPFShortcut AndAlso _
                   Not TypeOf pobjItemX Is ISPFShortcut Then

                ' Reached only when both arguments are non-Nothing and neither is a shortcut, so
                ' there is no basis for ordering them.
                Throw New ArgumentException("At least one of pobjItemX or pobjItemY must implement the IShortcut interface")

            ElseIf TypeOf pobjItemY Is ISPFShortcut AndAlso _
                   Not TypeOf pobjItemX Is ISPFShortcut Then

                Compare = -1

            ElseIf TypeOf pobjItemX Is ISPFShortcut AndAlso _
                   Not TypeOf pobjItemY Is ISPFShortcut Then

                Compare = 1

            Else
                ' Both arguments are shortcuts here, so the typed overload decides.
                Compare = Compare(CType(pobjItemX, ISPFShortcut), CType(pobjItemY, ISPFShortcut))

            End If

        End Function

        Public Overloads Function Compare(ByVal pobjItemX As ISPFShortcut, ByVal pobjItemY As ISPFShortcut) As Integer _
             Implements System.Collections.Generic.IComparer(Of ISPFShortcut).Compare

            Compare = -1

            If pobjItemX Is Nothing AndAlso pobjItemY Is Nothing Then

                Compare = 0

            ElseIf pobjItemX Is Nothing Then

                Compare = -1

            ElseIf pobjItemY Is Nothing Then

                Compare = 1

            Else

                ' Compares fields ordinally in the order SortValue, DisplayText, Tooltip, Icon,
                ' Category, Linkage, moving to the next field only while all earlier ones tie.
                ' SortValue "A" against "B" returns a negative value at once. "a" against "B" is
                ' positive, because ordinal comparison uses character codes rather than culture
                ' rules. A Nothing field sorts before any string, including an empty one.
                Compare = String.CompareOrdinal(pobjItemX.SortValue, pobjItemY.SortValue)

                If Compare = 0 Then _
                   Compare = String.CompareOrdinal(pobjItemX.DisplayText, pobjItemY.DisplayText)

                If Compare = 0 Then _
                   Compare = String.CompareOrdinal(pobjItemX.Tooltip, pobjItemY.Tooltip)

                If Compare = 0 Then _
                   Compare = String.CompareOrdinal(pobjItemX.Icon, pobjItemY.Icon)

                If Compare = 0 Then _
                   Compare = String.CompareOrdinal(pobjItemX.Category, pobjItemY.Category)

                If Compare = 0 Then _
                   Compare = String.CompareOrdinal(pobjItemX.Linkage, pobjItemY.Linkage)

            End If

        End Function

#End Region

    End Class

End Namespace
