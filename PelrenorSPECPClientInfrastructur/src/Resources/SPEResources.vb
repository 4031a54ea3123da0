Namespace Resources
    ''' <summary>
    ''' The user-visible texts of the infrastructure, looked up by resource id. The options add a
    ''' trailing colon, an ellipsis or a mandatory mark, an access-key underscore, or upper case.
    ''' An unknown id gives Nothing.
    ''' </summary>
    Public NotInheritable Class SPEResources
        Private Shared ReadOnly mobjTexts As New Dictionary(Of Integer, String) From {
            {9451, "Help"},
            {16377, "The module '{0}' cannot be found."},
            {23394, "Initializing"},
            {31030, "Exit"},
            {31034, "Loading module"},
            {31035, "Change Theme"},
            {31104, "About"},
            {31105, "Help"},
            {31106, "Preferences"},
            {31136, "Help"},
            {31153, "No login authenticator is available. The application cannot log you in."},
            {31220, "Desktop Client"}}

        Private Sub New()
        End Sub

        Public Shared Function GetString(pintResourceID As Integer) As String
            Return GetString(pintResourceID, SPEResourceOption.None)
        End Function

        Public Shared Function GetString(pintResourceID As Integer, penumOption As SPEResourceOption) As String
            Dim strText As String = Nothing
            If Not mobjTexts.TryGetValue(pintResourceID, strText) Then Return Nothing
            If penumOption.HasFlag(SPEResourceOption.UpperCase) Then strText = strText.ToUpper()
            If penumOption.HasFlag(SPEResourceOption.Mnemonic) Then strText = "_" & strText
            If penumOption.HasFlag(SPEResourceOption.Mandatory) Then strText &= " *"
            If penumOption.HasFlag(SPEResourceOption.Colon) Then strText &= ":"
            If penumOption.HasFlag(SPEResourceOption.Ellipsis) Then strText &= "..."
            Return strText
        End Function
    End Class
End Namespace
