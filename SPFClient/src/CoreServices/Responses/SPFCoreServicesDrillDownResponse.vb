' Wraps the root node of a drill-down result tree.
Imports SPF.Client.CoreServices.Types

Namespace CoreServices.Responses
    Public Class SPFCoreServicesDrillDownResponse
        Property Results As SPFCoreServicesDrillDownStructuredObject
    End Class
End Namespace
