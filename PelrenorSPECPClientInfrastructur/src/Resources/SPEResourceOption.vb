' Flags: the values are powers of two, so options combine, for example Colon Or Mandatory = 5.
Namespace Resources
    <Flags()> _
    Public Enum SPEResourceOption
        None = 0
        Colon = 1
        Ellipsis = 2
        Mandatory = 4
        Mnemonic = 8
        UpperCase = 16
    End Enum
End Namespace
