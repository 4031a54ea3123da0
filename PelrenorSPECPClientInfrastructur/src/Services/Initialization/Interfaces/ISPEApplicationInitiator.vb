' Start-up contract: Initialize takes the command-line arguments and returns a Boolean result.
Namespace Services.Initialization.Interfaces
    Public Interface ISPEApplicationInitiator
        Function Initialize(pstrCommandLineArgs As String()) As Boolean
        Sub InitializeHomeController()
    End Interface
End Namespace
