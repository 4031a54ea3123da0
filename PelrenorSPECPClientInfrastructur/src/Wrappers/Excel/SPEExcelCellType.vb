Namespace Wrappers.Excel
    ''' <summary>
    ''' Excel cell types
    ''' </summary>
    Public Enum SPEExcelCellType
        ''' <summary>
        ''' Label 
        ''' </summary>
        CellLabel = 1

        ''' <summary>
        ''' Value of cell
        ''' </summary>
        CellValue = 2

        ''' <summary>
        ''' Table header row
        ''' </summary>
        ColumnHeading = 3

        ''' <summary>
        ''' Used merely as a marker that we have found a cell which is not of interest.
        ''' </summary>
        Invalid = 4

        ''' <summary>
        ''' Title block 
        ''' </summary>
        TitleBlock = 5
    End Enum
End Namespace
