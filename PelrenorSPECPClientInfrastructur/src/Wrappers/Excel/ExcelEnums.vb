Namespace Wrappers.Excel
    Public Class ExcelEnums
        ''' <summary>
        ''' Horizontal alignment of a cell's text (Excel's XlHAlign values).
        ''' </summary>
        Public Enum ExcelHorizontalAlign
            General = 1
            Left = -4131
            Center = -4108
            Right = -4152
            Justify = -4130
        End Enum
    End Class
End Namespace
