Namespace SPF.Server.Schema.Model

    Public Enum RelDefTypes

        End1s

        End2s

        ''' <summary>
        ''' Covers both ends at once, combining End1s and End2s.
        ''' </summary>
        Both

    End Enum

End Namespace
