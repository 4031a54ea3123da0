Namespace Schema.Model
    ''' <summary>
    ''' One value record of a property, as the server lists it under the property's element. An
    ''' enum record's display name becomes the property's display string.
    ''' </summary>
    Public Class PropertyVal

        Public ReadOnly DisplayName As String
        Public ReadOnly CreationDate As String
        Public ReadOnly CreationUser As String
        Public ReadOnly TerminationDate As String
        Public ReadOnly TerminationUser As String
        Public SourceDomainUID As String = ""
        Public InconsistentInd As String = ""

        Public Sub New(ByVal pobjProperty As [Property], ByVal pstrDisplayName As String, ByVal pstrCreationDate As String, ByVal pstrCreationUser As String,
                       ByVal pstrTerminationDate As String, ByVal pstrTerminationUser As String)
            DisplayName = pstrDisplayName
            CreationDate = pstrCreationDate
            CreationUser = pstrCreationUser
            TerminationDate = pstrTerminationDate
            TerminationUser = pstrTerminationUser
            If Not String.IsNullOrEmpty(pstrDisplayName) Then pobjProperty.mstrEnumDisplayName = pstrDisplayName
        End Sub
    End Class

    ''' <summary>
    ''' Identifies a terminated relationship: its definition, its own UID and its two end UIDs.
    ''' </summary>
    Public Class RelSignatureDetail
        Public DefUID As String
        Public UID As String
        Public UID1 As String
        Public UID2 As String
    End Class
End Namespace
