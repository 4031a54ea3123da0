' Declares the operations for driving an Excel session: open the application, workbooks, a
' workbook, a worksheet and a cell range, write two-dimensional string arrays into that range with
' colours and styles, then save the result as an XPS or XLS report. Each level opened here has a
' matching Close member, and CloseRange pairs with the range made by AddRange.
Imports System.Collections

Namespace Wrappers.Excel
    Public Interface IExcelWrapper

        Sub OpenApplication()

        Sub GetWorkbooks()

        Sub GetWorkbook(ByVal pstrFileName As String)

        Sub OpenWorksheet(ByVal pstrSheetName As String)

        ''' <summary>
        ''' Both columns and rows are passed as strings, giving the two corner cells of the range.
        ''' </summary>
        Sub AddRange(ByVal pstrColumn1 As String, ByVal pstrRow1 As String, ByVal pstrColumn2 As String, ByVal pstrRow2 As String)

        ReadOnly Property Worksheets() As Object

        Sub OutputSpecialCharacter(ByVal pstrValue(,) As String, ByVal pstrFontName As String, ByVal plngFontColor As Integer, ByVal plngInteriorColor As Integer)

        Sub OutputStandardStyle(ByVal pstrValue(,) As String, ByVal plngFontColor As Integer, ByVal plngInteriorColor As Integer)

        Sub OutputBoldStyle(ByVal pstrValue(,) As String, ByVal plngFontColor As Integer, ByVal plngInteriorColor As Integer)

        Sub OutputTextOnly(ByVal pstrValue(,) As String, ByVal plngFontColor As Integer, ByVal plngInteriorColor As Integer)

        ''' <summary>
        ''' Overload that takes no interior colour.
        ''' </summary>
        Sub OutputTextOnly(ByVal pstrValue(,) As String, ByVal plngFontColor As Integer)

        Sub OutputTextJustified(ByVal pstrValue(,) As String, ByVal plngFontColor As Integer, ByVal plngInteriorColor As Integer, ByVal pobjTextJustification As ExcelEnums.ExcelHorizontalAlign)

        Sub InsertPicture(ByVal pstrImageName As String)

        Sub DeleteWorksheet(ByVal pstrSheetName As String)

        Sub AddPageBreak(ByVal pstrRow1 As String)

        Sub CloseApplication()

        Sub CloseWorkbooks()

        Sub CloseWorkbook()

        Sub CloseWorksheet()

        Sub CloseRange()

        Function GetAllDefineNames() As ArrayList

        ''' <summary>
        ''' Both save functions take only a file-name prefix and return a string.
        ''' </summary>
        Function SaveXPSReport(ByVal pstrFileNamePrefix As String) As String

        Function SaveXLSReport(ByVal pstrFileNamePrefix As String) As String

        Function ReadCellValue(ByVal pstrCol As String, ByVal pstrRow As String) As String

        Sub DisplayAlternateColours(ByVal pdblTintAndShade As Double)

        Sub MergeRange()

    End Interface
End Namespace
