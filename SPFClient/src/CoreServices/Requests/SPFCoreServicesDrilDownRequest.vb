' Carries the settings for a drill-down request: the starting object by UID and domain, the path
' to the target, two grouping levels and two display/limit flags.
Namespace CoreServices.Requests
    Public Class SPFCoreServicesDrilDownRequest
        Property StartingObjectToTargetObjectPath As String
        Property StartingObjectUID As String
        Property StartingObjectDomainUID As String
        Property FirstLevelGrouping As String
        Property SecondLevelGrouping As String
        Property DisplayGroupingDefinition As Boolean
        Property HonourQueryLimit As Boolean
    End Class
End Namespace
