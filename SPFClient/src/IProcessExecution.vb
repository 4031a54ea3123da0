' Launches a URI, either alone or with an object ID, domain ID and session.
Imports SPF.Client.Administration

Public Interface IProcessExecution

	Sub LaunchUri(ByVal pstrUri As String, ByVal pstrOBID As String, ByVal pstrDomainUID As String, ByVal pobjSPFSession As IDTCSPFSession)

	Sub LaunchUri(ByVal pstrUri As String)

End Interface
