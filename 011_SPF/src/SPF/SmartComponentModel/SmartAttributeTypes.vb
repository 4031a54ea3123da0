Namespace SPF.SmartComponentModel

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Lists the possible Attribute types.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Enum SmartAttributeTypes
        [Date]
        [Boolean]
        Text
        Numeric
        YesNo
        YesNoNull
        Links
        Enumerated
    End Enum

End Namespace
