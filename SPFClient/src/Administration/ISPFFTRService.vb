' Declares a WCF service contract for full-text-search preview results, with a blocking call and a
' task-based call for the same operation.
Option Explicit On
Option Infer On
Option Strict On


Namespace Administration
    ''' <summary>
    ''' ConfigurationName must match the contract name in the client's endpoint configuration, or
    ''' WCF cannot find an endpoint for this contract.
    ''' </summary>
    <CLSCompliant(True)> _
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="FTRService.ISPFFTRService")> _
    Public Interface ISPFFTRService

        ''' <summary>
        ''' The fault contract lets the server's FTRServiceException reach the client as a typed
        ''' fault, and its name and namespace must match the server's data contract.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISPFFTRService/GetPreviewResults", ReplyAction:="http://tempuri.org/ISPFFTRService/GetPreviewResultsResponse"), _
         System.ServiceModel.FaultContractAttribute(GetType(FTRServiceException), Action:="http://tempuri.org/ISPFFTRService/GetPreviewResultsFTRServiceExceptionFault", Name:="FTRServiceException", _
                  [Namespace]:="http://schemas.datacontract.org/2004/07/SPF.Common.FTR.Contracts.Types")> _
        Function GetPreviewResults(ByVal pobjFTRSearchRequest As FTRSearchRequest,
            ByVal pblnRelevanceMode As Boolean) _
            As FTRPreviewResult()

        ''' <summary>
        ''' It uses the same Action and ReplyAction as GetPreviewResults, so WCF treats both as one
        ''' operation and the server needs no separate asynchronous endpoint.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISPFFTRService/GetPreviewResults", ReplyAction:="http://tempuri.org/ISPFFTRService/GetPreviewResultsResponse")> _
        Function GetPreviewResultsAsync(ByVal pobjFTRSearchRequest As FTRSearchRequest,
            ByVal pblnRelevanceMode As Boolean) _
            As System.Threading.Tasks.Task(Of FTRPreviewResult())

    End Interface
End Namespace
