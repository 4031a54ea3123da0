Imports SPF.Common.FTR.Contracts.Types
Imports System.ServiceModel

Namespace SPF.Common.FTR.Contracts

    ''' <summary>
    ''' Simple interface that allows caller to index and query FTR collections, for specific OBIDs
    ''' </summary>
    ''' <remarks>
    ''' Each OBID needs to be tied to a specific domain through the operation context(which will 
    ''' allow the service to identify the proper endpoint) and all internal communication between
    ''' the management service and the FTR endpoint will be associated to the original session ID
    ''' retrieved from operation context.
    ''' </remarks>
    <ServiceContract()>
    Public Interface ISPFFTRService

        ''' <summary>
        ''' Identifies a list of OBIDs that have to be re-indexed on FTR. 
        ''' This could be a full, partial(sourced from a document ST)re-index
        ''' </summary>
        <OperationContract()>
        <FaultContract(GetType(FTRServiceException))>
        Function IndexObjects(ByVal lobjIndexObject As FTRIndexRequest) As Dictionary(Of String, String)                        'A dictionary of tuples. Key has the OBID and value is the FTR operation status

        ''' <summary>
        ''' Searches through the provided OBID, according to the specified filters.
        ''' It is the responsibility of FTR to connect against its  actual engine, and extract
        ''' results meeting the specified criteria.
        ''' </summary>
        ''' <param name="lobjSearchobject">Provides a list of OBIDs,domains and a full FTR search based on terms or/and categories</param>
        ''' <remarks>
        ''' Concrete implementation of this method can retrieve extracted data from MSSQL engine
        ''' </remarks>
        <OperationContract()>
        <FaultContract(GetType(FTRServiceException))>
        Function SearchObjects(ByVal lobjSearchobject As FTRSearchRequest) As Dictionary(Of String, List(Of String()))

        ''' <summary>
        ''' Deletes object from FTR Index
        ''' </summary>
        ''' <param name="pstrOBIDDomainUID">the concat of OBID and domain uID that uniquely identifies object in index</param>
        ''' <param name="pobjFTROptions">The options that provide execution context for FTR and control the way data will be handled</param>
        ''' <returns>True/false</returns>
        <OperationContract()>
        <FaultContract(GetType(FTRServiceException))>
        Function DeleteObject(ByVal pstrOBIDDomainUID As String, ByVal pobjFTROptions As FTROptions) As Boolean

        ''' <summary>
        ''' Retrieves direct results for preview purposes
        ''' </summary>
        ''' <param name="pobjFTRSearchRequest">The search request object used for preview retrieval</param>
        ''' <param name="pblnRelevanceMode">Retrieval mode for results</param>
        ''' <remarks>Web method</remarks>
        <OperationContract()>
        <FaultContract(GetType(FTRServiceException))>
        Function GetPreviewResults(ByVal pobjFTRSearchRequest As FTRSearchRequest, ByVal pblnRelevanceMode As Boolean) As List(Of FTRPreviewResult)

        ''' <summary>
        ''' Provides FTR engine(s) with the ability to perform any kind of diagnostics necessary to identify 
        ''' whether the server is in a stable state.
        ''' </summary>
        ''' <returns>A list of issues that may have been detected</returns>
        <OperationContract()>
        <FaultContract(GetType(FTRServiceException))>
        Function DiagnoseFTR() As String


        ''' <summary>
        ''' Given a set of categories, values and ranges in the request object, executes search against db
        ''' and returns with a list of OBID & and a Common.Contracts.Types.SPFOBjectInstance
        ''' supporting data to generate a final result. 
        ''' This is to accommodate class by class retrieving
        ''' </summary>
        ''' <returns>A set of OBID,class and UID that will allow higher level component that interact with
        ''' SPF ST to extract the final data</returns>
        <OperationContract()>
        <FaultContract(GetType(FTRServiceException))>
        Function GetSummaryResultsForOData(ByVal pobjFTRODataRequest As FTRSearchRequest) As Dictionary(Of String, Integer)

        ''' <summary>
        ''' Given a set of categories, values and ranges in the request object, executes search against db
        ''' and returns with a list of OBID & and a Common.Contracts.Types.SPFOBjectInstance
        ''' supporting data to generate a final result. 
        ''' This is to accommodate class by class retrieving
        ''' </summary>
        ''' <param name="pobjFTRODataRequest">An object that should preferably contain object class so that results can be pre-filtere</param>
        ''' <returns>A set of OBID,class and UID that will allow higher level component that interact with
        ''' SPF ST to extract the final data</returns>
        <OperationContract()>
        <FaultContract(GetType(FTRServiceException))>
        Function GetResultsForOData(ByVal pobjFTRODataRequest As FTRSearchRequest) As FTRODataSearchResponse

        ''' <summary>
        ''' Verifies whether the FTR collection has been completed with no issues and defined as a complete full text record
        ''' target for the current configuration
        ''' </summary>
        <OperationContract()>
        <FaultContract(GetType(FTRServiceException))>
        Function ValidateFTRCollection(ByVal pobjFTROptions As FTROptions) As Boolean


    End Interface
End Namespace
