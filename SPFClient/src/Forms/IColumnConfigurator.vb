Option Infer On
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports SPF.SmartComponentModel

Namespace Forms
    ''' <summary>
    ''' Interface which is used by SPFTables, SPFLists, and SPFTrees
    ''' which require client-side customisation of column sets.
    ''' </summary>
    Public Interface IColumnConfigurator
        ''' <summary>
        ''' Returns an array of column header objects which should be displayed on the
        ''' list, table or tree specified.
        ''' </summary>
        Function ColumnsRequired(ByVal item As ISmartComponent) As ColumnHeader()
    End Interface
End Namespace
