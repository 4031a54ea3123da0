Namespace Resources
    ''' <summary>
    ''' Numbers in the client message table (SPFResources) of the captions the forms use by name.
    ''' </summary>
    Public Enum ResourceStringId
        spfres_OK = 7166
        spfres_CLOSE = 9700
        spfres_FIELDNAME = 9701
        IDS_ListEdit = 9702
    End Enum

    ''' <summary>
    ''' Numbers in the client message table of the server dialog's captions and messages.
    ''' </summary>
    Public NotInheritable Class ArgusMessages
        Public Const SPF_Common__OK As Integer = 7166
        Public Const SPF_Common__Cancel As Integer = 7080
        Public Const SPF_Common__Label__Name As Integer = 9703
        Public Const SPF__Administration__SPFServers_WebHost_Label As Integer = 9704
        Public Const SPF__Administration__SPFServers_WebDirectory_Label As Integer = 9705
        Public Const SPF_Common__Button__Delete As Integer = 9706
        Public Const SPF_Common__label__Validate As Integer = 9707
        Public Const SPF__Administration__CreateServer_Title As Integer = 9708
        Public Const SPF__Administration__EditServer_Title As Integer = 9709
        Public Const SPF__Administration__SPFServers_SSL_Field As Integer = 9069
        Public Const SPF__Administration__SPFServers_Trusted_Field As Integer = 9070
        Public Const SPF_Common__Message__RequiredField As Integer = 9710
        Public Const SPF_Common__ConnectionSuccessfulMessage As Integer = 9711
    End Class
End Namespace
