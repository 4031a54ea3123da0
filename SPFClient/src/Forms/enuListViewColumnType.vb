' Classifies list view columns as text, numeric or date, numbered from 1.
Namespace Forms
    Public Enum enuListViewColumnType
        Text = 1
        Numeric = 2
        [Date] = 3
    End Enum

End Namespace
