Namespace SPF.SmartComponentModel

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Lists the possible Attribute types.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Enum SmartAttributeTypes
        ''' <summary>
        ''' No values are given, so members count up from zero: Date is 0, Boolean is 1 and
        ''' sptString is 11, and inserting a member shifts every later value.
        ''' </summary>
        [Date]
        [Boolean]
        Text
        Numeric
        YesNo
        YesNoNull
        Links
        Enumerated
        Checkbox
        Number
        Discrete
        sptString
    End Enum

End Namespace
