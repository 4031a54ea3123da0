Imports System.ServiceModel

Namespace SPF.Common.FileService.Contracts

    ''' <summary>
    ''' Simple file service contract that allows to upload files to the server as supported by 
    ''' the spf farm
    ''' </summary>
    <ServiceContract()>
    Public Interface ISPFFileService

        ''' <summary>
        ''' Uploads files to the server
        ''' </summary>
        ''' <param name="pobjFile">Source file that will be uploaded</param>
        ''' <returns>A response</returns>
        <OperationContract()>
        Function UploadFile(ByVal pobjFile As UploadFileRequest) As UploadFileResponse


    End Interface

End Namespace
