/*
 * Groups the operations the web controllers use on one user's RENVATEC data: session and login,
 * factories and machines, programs, users and roles, reports, products, workflows and their
 * templates, and the saving of entities from a Breeze bundle. Login configures the Dao's file
 * server, vault and debug settings and then logs in, and LogOut logs out. In MMSDataService the
 * kept reads behind the flagged calls are dropped at both Login and LogOut, so they never pass
 * from one user to the next.
 */
using System;
using System.Collections.Generic;
using RENVATEC.Data;
using RENVATEC.Data.Models;
using SPF.Client.Administration;

namespace RENVATEC.Service.Interfaces
{
    /// <summary>
    /// The RENVATEC data of one user's SPF session, as the web controllers read and write it.
    /// Calls with an isGetFromDB (isCacheData) flag read the server only when asked to, and
    /// otherwise answer from what the previous read of the same arguments returned.
    /// </summary>
    public interface IMMSDataService
    {
        #region Session
        /// <summary>
        /// Takes the file server, site, vault path and debug settings along with the credentials;
        /// MMSDataService configures the Dao with the former before the login and always names the
        /// RENVATEC web client.
        /// </summary>
        RENVATECUser Login(RENVATECParameters parameter);
        void LogOut();
        SPFSession GetSPFSession();
        RENVATECUser GetCurrentUser();
        IList<PermissionType> GetLoginUserPermissions();
        /// <summary>
        /// These three account calls take the server and site as arguments; MMSDataService passes
        /// them to the Dao with the RENVATEC web client added.
        /// </summary>
        void LockUser(string userName, string serverName, string siteName);
        void SendVerification(string userName, string serverName, string siteName);
        void ResetPasswordByVerification(string verificationCode, string newPassword, string serverName, string siteName);
        RENVATECOptions GetRENVATECOptions();
        /// <summary>
        /// Maps an ISO 4217 code such as EUR to a symbol such as €; an empty or null code gives an
        /// empty text.
        /// </summary>
        string CurrencyCodeMapper(string currencyCode);
        #endregion

        #region Factories and machines
        IList<RENVATECFactory> GetFactories();
        /// <summary>
        /// Takes the factory's name, not its UID.
        /// </summary>
        void SetCurrentFactory(string factoryName);
        RENVATECFactory RefreshFactoryData(string factoryUID, bool isRefreshStatus);
        IList<RENVATECSubFactory> GetSubFactories(string factoryUid);
        /// <summary>
        /// With an empty subFactoryUid the whole tree comes back; otherwise only the nodes below
        /// it, without the sub-factory itself, and nothing when no node has it as parent.
        /// isGetFromDB false reuses the tree kept for the same factoryUid.
        /// </summary>
        IList<RENVATECSubFactory> GetSubFactoriesTree(string factoryUid, string subFactoryUid, bool isGetFromDB);
        IList<RENVATECSubFactory> GetSubFactoryTreeByMachine(string machineUid);
        IList<RENVATECMachine> GetMachinesInFactoryTree(string factoryUid);
        /// <summary>
        /// MMSDataService does not pass factoryUID on; the machine is looked up by machineUID
        /// alone.
        /// </summary>
        RENVATECMachine GetMachineData(string factoryUID, string machineUID);
        void RelocateMachineToFactory(string machineUid, string factoryUid, string newMachineName);
        List<string> GetMachineCategories();
        List<string> GetMachineCategoryTypes(string categoryName);
        List<string> GetFactoryProductionCurrencyList();
        RENVATECMachineCalibrationTask GetMachineCalibrationTask(string machineUid);
        bool IsMachineCreatedCalibrationTask(string machineUid);
        #endregion

        #region Programs
        /// <summary>
        /// The flag is inverted: isCacheData true answers from the kept read for this factoryUID,
        /// and false reads the server again.
        /// </summary>
        List<RENVATECProgram> GetFactoryPrograms(string factoryUID, bool isCacheData);
        RENVATECProgram GetProgramData(string programUidOrName, string programVersion);
        void SetProgramData(string programUID, List<RENVATECFile> files, List<RENVATECFile> restoreFiles, List<RENVATECFactory> factories);
        void SetProgramsMachinesRel(List<RENVATECProgram> programs, List<RENVATECMachine> machines);
        void SetProgramMachineRel(string programUID, string machineUID, bool isAddRelationship);
        RENVATECPartProgramSchedulerTask GetProgramScheduler();
        IList<RENVATECFile> GetProgramTerminatedFiles(string programUID);
        /// <summary>
        /// With a machine UID the download is for that machine; DownloadProgramFiles calls the
        /// Dao's one-argument DownloadProgram with the program UID only.
        /// </summary>
        List<string> DownloadProgram(string programUID, string machineUID);
        List<string> DownloadProgramFiles(string programUID);
        void RunProgramDownloadTask(bool isFilesInCurrentFactory, string programUID);
        #endregion

        #region Users and roles
        IList<RENVATECUser> GetUsers();
        IList<RENVATECUser> GetUsersByRole(string roleName);
        RENVATECUser GetUserByName(string userName);
        RENVATECUser GetUserData(string userUidOrName);
        void SetUserFactoryRestrict(string userUID, List<RENVATECFactory> factories);
        /// <summary>
        /// Only the UIDs of the given roles reach the Dao; the roles' other fields are ignored.
        /// </summary>
        void SetUserRoles(string userUid, List<RENVATECRole> roles);
        IList<RENVATECRole> GetRENVATECRoles();
        /// <summary>
        /// The user's roles whose UID is also among GetRENVATECRoles; an empty list when the Dao
        /// has no roles for the user.
        /// </summary>
        IList<RENVATECRole> GetUserRENVATECRoles(string userUid);
        #endregion

        #region Reports
        IList<RENVATECReportData> CreateMachineUsingDetailChartData(string machineUID, DateTime startDate, DateTime endDate);
        /// <summary>
        /// The kept read is keyed by machine UID and both dates, each to the tick, so a different
        /// date range always reads again.
        /// </summary>
        IList<RENVATECExecuteRecord> CreateMachineUsingDetailTextData(string machineUID, DateTime startDate, DateTime endDate, bool isGetFromDB);
        IList<RENVATECReportData> CreateMachineUsingPieChartData(string machineUID, string startDate, string endDate, string workTime);
        IList<RENVATECReportData> CreateMachineStatusTimeLineData(string machineUID, DateTime startDate, DateTime endDate);
        IList<RENVATECReportData> CreateMachineUsingRateChartData(List<RENVATECMachine> machines, string startDate, string endDate, string workTime);
        IList<RENVATECReportData> CreateMachineUsingEffectiveChartData(List<RENVATECMachine> machines, string startDate, string endDate, string workTime);
        IList<RENVATECReportData> CreateMachineStatusHours(List<RENVATECMachine> machines, string startDate, string endDate, string workTime);
        IList<RENVATECOeeData> CreateMachinesOeeData(List<RENVATECMachine> machines, string startDate, string endDate);
        RENVATECOeeData CreateFactoryOeeData(string factoryUid, string startDate, string endDate);
        IList<RENVATECReportData> CreateUserRateChartData(List<RENVATECUser> users, DateTime startDate, DateTime endDate, string workTimeUnit);
        IList<RENVATECReportData> CreateMeasurementQualifiedChartData(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate);
        IList<RENVATECReportData> CreateMeasurementQualifiedChartDataByFilter(string dateFilter);
        IList<RENVATECFactory> CreateFactoriesDashboardReportData(string dateFilter);
        IList<RENVATECReportData> CreateDevicePerformanceDataForFactories(string dateFilter);
        IList<RENVATECReportData> CreateOperatorPerformanceDataForFactories(string dateFilter);
        /// <summary>
        /// days counts back from the current UTC time: 7 gives the notifications between seven days
        /// before now and now.
        /// </summary>
        IList<RENVATECInfoNotify> GetNotifications(int days);
        /// <summary>
        /// The kept read is keyed by the machines' UIDs in list order and by the dates, so the same
        /// machines in the same order reuse it, while a different order is a different key.
        /// </summary>
        IList<RENVATECReport> SearchMeasurementReport(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate, bool isGetFromDB);
        IList<RENVATECReport> SearchMeasurementReportByCount(string queryCount);
        IList<RENVATECFile> SearchCalibrationResults(string machineUid, DateTime startDate, DateTime endDate, bool isGetFromDB);
        IList<RENVATECFile> SearchCalibrationResultsByCount(string machineUid, string queryCount);
        /// <summary>
        /// isNewestFirst is not part of the kept read's key: it only sorts a copy by OperationDate
        /// after the read, so switching it reuses the same kept activities.
        /// </summary>
        IList<RENVATECActivity> SearchLogData(DateTime startDate, DateTime endDate, List<RENVATECUser> users, string keyword, bool isGetFromDB, bool isNewestFirst);
        List<RENVATECWorkflow> CreateCompletedWorkflowReportData(DateTime startDate, DateTime endDate, string workflowName, bool isGetFromDB);
        string GetFileUrl(string modelUid, bool isReport);
        #endregion

        #region Products
        IList<RENVATECPart> GetProducts();
        IList<RENVATECPart> GetProducts(string productId);
        #endregion

        #region Workflows
        List<RENVATECWorkflow> GetWorkflows();
        List<RENVATECWorkflowStep> GetWorkflowSteps(string workflowUid, bool isCompletedWorkflow, bool isAllowEdit);
        void DeleteWorkflow(string workflowUid, string workflowObjectUid);
        void PauseResumeWorkflow(string workflowUid, string workflowObjectUid, WorkflowStatus status);
        List<RENVATECWorkflowStep> GetMyWorkflowSteps();
        IList<RENVATECWorkflowStepAction> GetActionsForMyTask(string workflowStepUid);
        void PerformWorkflowStep(string workflowStepUid, int workflowStepActionType, string comments, string msgToNextStep);
        void ReassignWorkflowStep(string workflowStepUid, IList<string> assignToObjectUids);
        void UpdateWorkflow(RENVATECWorkflow workflow, RENVATECWorkflowStep workflowStep);
        bool GetObjWorkflowIsActive(string objUid);
        IList<RENVATECWorkflow> GetObjWorkflowTemplates(string objUid);
        IList<RENVATECWorkflow> GetWorkflowTemplatesForInterface(string objInterface);
        IList<RENVATECWorkflowStep> GetActiveWorkflowSteps(string objUid);
        void AttachWorkflowToObject(string objUid, string workflowTemplateUid, Dictionary<string, string> stepsReassignToUsers);
        bool IsObjectInWorkflow(string objectUid);
        LanreFenApplication GetWorkflowStepApplication(string workflowStepUid);
        List<RENVATECWorkflowChecklistItem> GetWorkflowChecklistItems(string workflowStepUid);
        void SaveWorkflowChecklistItems(List<RENVATECWorkflowChecklistItem> checklistItems, string workflowStepUid);
        #endregion

        #region Workflow templates
        List<WorkflowTemplate> GetWorkflowTemplates();
        /// <summary>
        /// Only the steps of the template; the accept and reject routes come from the two members
        /// below, across all templates.
        /// </summary>
        List<WorkflowTemplateStep> GetWorkflowTemplateStepsByUID(string templateUid);
        List<WorkflowAcceptStep> GetWorkflowAcceptSteps();
        List<WorkflowRejectStep> GetWorkflowRejectSteps();
        List<WorkflowRecipient> GetWorkflowRecipients();
        List<WorkflowStepDefinition> GetWorkflowStepDefinitions();
        List<WorkflowStepApplication> GetWorkflowStepApplications();
        List<WorkflowTemplateType> GetWorkflowTemplateTypes();
        List<WorkflowStepType> GetWorkflowStepTypes();
        List<WorkflowTemplateStepStatus> GetWorkflowTemplateStepStatuses();
        List<WorkflowChecklist> GetWorkflowChecklists();
        /// <summary>
        /// Unlike the overload that takes a workflowStepUid, this one has no step argument and
        /// returns WorkflowChecklistItem rather than RENVATECWorkflowChecklistItem values.
        /// </summary>
        List<WorkflowChecklistItem> GetWorkflowChecklistItems();
        List<WorkflowStepClass> GetWorkflowStepClasses();
        List<WorkflowEmailDef> GetWorkflowEmailDefinitions();
        List<WorkflowReceiptReason> GetWorkflowReceiptReasons();
        #endregion

        #region Saving entities (the Breeze save bundle)
        /// <summary>Creates the entity on the server (the Dao's Save of its type).</summary>
        void Save(object entity);
        /// <summary>Writes the entity's changes to the server (the Dao's Update of its type).</summary>
        void Update(object entity);
        /// <summary>Deletes the entity on the server (the Dao's Delete of its type).</summary>
        void Delete(object entity);
        #endregion
    }
}
