namespace RENVATEC.Data
{
    /// <summary>
    /// A machine's state, parsed by name from the login's RENVATECLinkedInMPState.
    /// </summary>
    public enum RENVATECMachineStates
    {
        PowerDown,
        Idle,
        Execute,
        Using,
        Error,
        Service
    }

    /// <summary>
    /// The kind of a file; its name is the file role the server stores (None: no role).
    /// </summary>
    public enum RENVATECFileType
    {
        None,
        General,
        Program,
        CAD,
        Report,
        Inspect,
        Icon,
        Image,
        Prob,
        Readme,
        RENVATECReport,
        RENVATECCalibrationResult
    }

    /// <summary>
    /// A sensor's state, most severe first: ordering by value puts the worst state first.
    /// </summary>
    public enum PulseSensorStates
    {
        Critical,
        Error,
        Warning,
        Disconnected,
        Ok
    }

    /// <summary>
    /// The kind of work of a machine login, parsed by name from the server.
    /// </summary>
    public enum RENVATECWorkType
    {
        Measurement,
        Calibration
    }

    /// <summary>
    /// A permission the login user's client methods grant (area and action).
    /// </summary>
    public enum PermissionType
    {
        FactoryCreate,
        FactoryDelete,
        FactoryUpdate,
        FactoryView,
        SubFactoryCreate,
        MachineCreate,
        MachineDelete,
        MachineUpdate,
        MachineView,
        UserCreate,
        UserDelete,
        UserUpdate,
        UserView,
        WorkflowAttach,
        WorkflowDelete,
        WorkflowUpdate,
        WorkflowClaim,
        WorkflowReassign,
        WorkflowReject,
        WorkflowSignOff,
        WorkflowView,
        WorkflowReportOverdue,
        WorkflowReportStatus,
        ReportCreate,
        ReportPrint,
        ReportView,
        PulseUpdate,
        PulseView,
        ProductView,
        SQStatView,
        SettingsUpdate,
        ActivityLogView
    }

    /// <summary>
    /// A workflow's state as shown to the web client, which sends the number back.
    /// </summary>
    public enum WorkflowStatus
    {
        InProgress,
        Overdue,
        Paused,
        Completed
    }

    /// <summary>
    /// A step's status code on the server: NR not ready, RS ready (Ready is the same value).
    /// </summary>
    public enum WorkflowStepStatus
    {
        NR,
        RS,
        Ready = RS
    }

    /// <summary>
    /// The web client's step actions; each number comes back as the WorkflowActionType of that value.
    /// </summary>
    public enum WorkflowStepActionType
    {
        Forward,
        Claim,
        Reject,
        Checklist,
        Update
    }

    /// <summary>
    /// A step action sent to the server: the name is the server method, the value the
    /// WorkflowStepActionType the client was given.
    /// </summary>
    public enum WorkflowActionType
    {
        SignOffStep = WorkflowStepActionType.Forward,
        ClaimStep = WorkflowStepActionType.Claim,
        RejectStep = WorkflowStepActionType.Reject,
        ReassignStep = WorkflowStepActionType.Update,
        Unclaim
    }

    /// <summary>
    /// The program that opens the connection; the name is sent as the connection's CalledFrom.
    /// </summary>
    public enum RENVATECClient
    {
        RENVATECWeb
    }

    /// <summary>
    /// Which data of a product query is exposed; the name is sent as RENVATECDataScopeType.
    /// </summary>
    public enum RENVATECDataScopeTypes
    {
        PublicScope,
        OnlyPrivateScope,
        BothPublicPrivateScope
    }

    /// <summary>
    /// Which access of a product query applies; the name is sent as RENVATECDataAccessType.
    /// </summary>
    public enum RENVATECDataAccessTypes
    {
        BothPublicPrivateAccess
    }
}
