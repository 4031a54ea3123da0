Namespace SPF.Diagnostics

    ''' -------------------------------------------------------------------------------- 
    ''' <summary>
    ''' Indicates the type of the tracing event.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Enum TracingTypes
        ''' <summary>
        ''' The general tracing event.
        ''' </summary>
        General = 0
        ''' <summary>
        ''' The performance tracing event.
        ''' </summary>
        Performance = 1
        ''' <summary>
        ''' The tracing event dealing with requests from the web or desktop clients.
        ''' </summary>
        WebRequest = 2
        ''' <summary>
        ''' The schema related tracing event.
        ''' </summary>
        Schema = 3
        ''' <summary>
        ''' The database access event.
        ''' </summary>
        DatabaseAccess = 4
        ''' <summary>
        ''' The SQL event.
        ''' </summary>
        SQL = 5
        ''' <summary>
        ''' The core library event.
        ''' </summary>
        Core = 6
        ''' <summary>
        ''' The email events.
        ''' </summary>
        Email = 7
        ''' <summary>
        ''' The logon related events.
        ''' </summary>
        Login = 8
        ''' <summary>
        ''' The events relating to the TEF tool.
        ''' </summary>
        TEF = 9
        ''' <summary>
        ''' The events of remote web services calls.
        ''' </summary>
        RemoteServices = 10
        ''' <summary>
        ''' The events of DocMgmt utility
        ''' </summary>
        DocMgmt = 11
        ''' <summary>
        ''' The events from loader (Mods resolver)
        ''' </summary>
        Loader = 12
        ''' <summary>
        ''' The events from scheduler
        ''' </summary>
        Scheduler = 13
        ''' <summary>
        ''' Custom tracing
        ''' </summary>
        Custom = 14
        ''' <summary>
        ''' API Tracing
        ''' </summary>
        APITrace = 15
        ''' <summary>
        ''' Metering 
        ''' </summary>
        Metering = 16
        ''' <summary>
        ''' Network connection events (file transfers, pings).
        ''' </summary>
        Connectivity = 17
        ''' <summary>
        ''' Client side events: the client API, its user interface, file handling, processing,
        ''' run time, debugging and application warnings.
        ''' </summary>
        Client = 18
        COMMON_WIN_UI = 19
        SPFClient = 20
        FileHandling = 21
        ClientProcessing = 22
        runtime = 23
        Debug = 24
        ApplicationWarning = 25
    End Enum

End Namespace
