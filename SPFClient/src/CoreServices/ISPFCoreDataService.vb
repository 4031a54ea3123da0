Option Infer On
Option Strict On
Option Explicit On

Imports SPF.Client.CoreServices.Requests
Imports SPF.Client.CoreServices.Responses
Imports SPF.Client.Schema.Collection


Namespace CoreServices
    ''' <summary>
    ''' Core data access used by the session through its SPFCoreService property.
    ''' </summary>
    Public Interface ISPFCoreDataService

        ''' <summary>
        ''' Expands drilldown from the given object, returning the root catalogue object(s).
        ''' </summary>
        ''' <param name="pobjSPFCoreServicesDrilDownRequest">contains json string as DrilldownCriteria and also projection property uid set on DrilldownTargetProperty.</param>
        Function GetDrillDownByGrouping(
                                            pobjSPFCoreServicesDrilDownRequest As SPFCoreServicesDrilDownRequest) As _
                                        SPFCoreServicesDrillDownResponse

        ''' <summary>
        ''' OBIDs are grouped in a HashSet per domain UID, so a duplicate OBID within one domain is
        ''' sent only once.
        ''' </summary>
        Function GetPPMDTOObjectsByOBIDsForTreeView(lobjOBIDsByDomainUID As Dictionary(Of String, HashSet(Of String))) As IObjectDictionary


    End Interface
End Namespace
