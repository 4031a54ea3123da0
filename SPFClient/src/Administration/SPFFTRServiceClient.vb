' Wraps the service contract in a ClientBase proxy so callers can ask the full-text service for
' preview results, either blocking or as a Task. Each method forwards its arguments unchanged to
' the channel that ClientBase opens from the endpoint chosen in a constructor.
Namespace Administration
<System.CLSCompliantAttribute(True), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
 System.Diagnostics.DebuggerStepThroughAttribute()> _
Public Class SPFFTRServiceClient
    Inherits System.ServiceModel.ClientBase(Of ISPFFTRService)
    Implements ISPFFTRService

    ''' <summary>
    ''' The empty body still calls ClientBase's parameterless constructor, which reads the default
    ''' endpoint for this contract from configuration.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub

    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    Public Function GetPreviewResults(ByVal pobjFTRSearchRequest As FTRSearchRequest, ByVal pblnRelevanceMode As Boolean) As FTRPreviewResult() Implements ISPFFTRService.GetPreviewResults
        Return MyBase.Channel.GetPreviewResults(pobjFTRSearchRequest, pblnRelevanceMode)
    End Function

    ''' <summary>
    ''' Returns the channel's Task without awaiting it, so failures surface when the caller awaits
    ''' the result.
    ''' </summary>
    Public Function GetPreviewResultsAsync(ByVal pobjFTRSearchRequest As FTRSearchRequest, ByVal pblnRelevanceMode As Boolean) As Task(Of FTRPreviewResult()) Implements ISPFFTRService.GetPreviewResultsAsync
        Return MyBase.Channel.GetPreviewResultsAsync(pobjFTRSearchRequest, pblnRelevanceMode)
    End Function

End Class
End Namespace
