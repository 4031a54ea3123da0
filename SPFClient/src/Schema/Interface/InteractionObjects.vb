' Declares a registry lookup contract for the schema editor location, and enumerations for report
' output formats, combo box display modes and form modes.
Namespace Schema.Interface

    Public Interface ISPFRegistryAccess
        Function GetSchemaEditorLocation() As String
    End Interface

    Public Enum OutputTypes
        LISTVIEW
        EXCEL
        EXCELEXTENDED
        WORD
        HTML
        CUSTOMREPORT
        XHTML
        XHTMLEXCEL
        XHTMLWORD
        EXCELREPEATED
        EXCELOPENXML
        CSV
        CSVREPEATED
    End Enum

    Public Enum SPFComboDisplay
        NAME
        DESCRIPTION
        NAMEANDDESCRIPTION
        NOTSET
        ''' <summary>
        ''' Default shares the value of NOTSET, so the two names compare equal.
        ''' </summary>
        [Default] = NOTSET
    End Enum


    Public Enum SPFFormModes
        CREATE
        UPDATE
        QUERY
        INFO
        COPY
        REVISE
    End Enum

End Namespace
