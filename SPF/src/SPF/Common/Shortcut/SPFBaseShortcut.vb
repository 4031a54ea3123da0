' Supplies the shared data and identity behaviour for shortcut entries: six string properties, a
' completeness check, ordering and equality. Both CompareTo overloads and Equals delegate to one
' lazily created SPFShortcutComparer. That comparer orders by SortValue, then DisplayText,
' Tooltip, Icon, Category and Linkage, so sorting and equality agree. GetHashCode hashes the same
' six values, so shortcuts that compare equal produce equal hashes.
Imports SPF.Common.Resources

Namespace SPF.Common.Shortcut

    Public MustInherit Class SPFBaseShortcut
        Implements ISPFShortcut, IComparable, System.IComparable(Of ISPFShortcut)

#Region "fields..."
        Private mobjComparer As SPFShortcutComparer

#End Region

#Region "properties..."

        Public Property Category() As String Implements ISPFShortcut.Category

        Public Property DisplayText() As String Implements ISPFShortcut.DisplayText

        Public Property Icon() As String Implements ISPFShortcut.Icon

        Public Property Linkage() As String Implements ISPFShortcut.Linkage

        Public Property SortValue() As String Implements ISPFShortcut.SortValue

        Public Property Tooltip() As String Implements ISPFShortcut.Tooltip

        ''' <summary>
        ''' Created on first access and reused for the life of the instance.
        ''' </summary>
        Protected ReadOnly Property Comparer() As SPFShortcutComparer
            Get

                Comparer = mobjComparer
                If Comparer Is Nothing Then
                    mobjComparer = New SPFShortcutComparer
                    Comparer = mobjComparer
                End If

            End Get
        End Property

#End Region

#Region "methods..."

        ''' <summary>
        ''' True only when all six properties are non-empty. Derived classes may override this to
        ''' add their own checks.
        ''' </summary>
        Public Overridable Function Validate() As Boolean Implements ISPFShortcut.Validate

            Validate = (Not String.IsNullOrEmpty(Category) AndAlso _
                        Not String.IsNullOrEmpty(DisplayText) AndAlso _
                        Not String.IsNullOrEmpty(Icon) AndAlso _
                        Not String.IsNullOrEmpty(Linkage) AndAlso _
                        Not String.IsNullOrEmpty(SortValue) AndAlso _
                        Not String.IsNullOrEmpty(Tooltip))

        End Function

        Public Overridable Overloads Function CompareTo(ByVal pobjOther As Object) As Integer _
             Implements System.IComparable.CompareTo

            CompareTo = Comparer.Compare(Me, pobjOther)

        End Function

        Public Overridable Overloads Function CompareTo(ByVal pobjOther As ISPFShortcut) As Integer _
             Implements System.IComparable(Of ISPFShortcut).CompareTo

            CompareTo = Comparer.Compare(Me, pobjOther)

        End Function

        Public Overrides Function GetHashCode() As Integer

            Dim lstrHashCode As String
            Dim lintHashCode As Integer

            ' Equality requires all six strings to match ordinally, so equal shortcuts build
            ' identical joined strings and therefore equal hashes.
            lstrHashCode = String.Format("{0}:{1}:{2}:{3}:{4}:{5}", Category, DisplayText, Icon, Linkage, SortValue, Tooltip)
            lintHashCode = lstrHashCode.GetHashCode

            GetHashCode = lintHashCode

        End Function

        Public Overrides Function Equals(ByVal pobjOther As Object) As Boolean

            ' Nothing or a non-shortcut argument never yields 0 here, because the comparer returns
            ' 1 whenever the second item is Nothing or is not a shortcut.
            Equals = (Comparer.Compare(Me, pobjOther) = 0)

        End Function

#End Region

    End Class

End Namespace
