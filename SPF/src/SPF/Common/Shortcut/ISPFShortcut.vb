Namespace SPF.Common.Shortcut

    ''' <summary>
    ''' Describes a shortcut through six read-write string properties, covering display, icon,
    ''' linkage and sort value, plus a Boolean self-check.
    ''' </summary>
    Public Interface ISPFShortcut

#Region "Properties"


        Property Category() As String

        Property DisplayText() As String

        Property Icon() As String

        Property Linkage() As String

        Property SortValue() As String

        Property Tooltip() As String

#End Region

#Region "Methods"
        Function Validate() As Boolean
#End Region

    End Interface

End Namespace
