Namespace Global.SPF.Common.Collections
    ''' <summary>
    ''' Strings by key (case-insensitive); a missing key reads as Nothing.
    ''' </summary>
    Public Class StringCollection
        Inherits System.Collections.Specialized.StringDictionary
    End Class

    ''' <summary>
    ''' String arrays by key, e.g. the container IDs of each domain.
    ''' </summary>
    Public Class StringArrayCollection
        Inherits Dictionary(Of String, String())
    End Class
End Namespace
