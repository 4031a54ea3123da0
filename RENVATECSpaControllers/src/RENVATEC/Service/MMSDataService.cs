/*
 * Implements IMMSDataService by handing almost every call to one RENVATECDao and adding only a
 * little work of its own. A per-instance table keeps the results of the flagged reads, keyed by
 * operation name and arguments, and Login and LogOut empty it. The sub-factory tree is flattened,
 * with each node's parent UID derived from its key, and cut to a subtree on request. User roles
 * are filtered to RENVATEC roles, workflow routes are gathered template by template, and Save,
 * Update and Delete pick the Dao overload that fits the entity's runtime type.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.CSharp.RuntimeBinder;
using RENVATEC.Data;
using RENVATEC.Data.Models;
using RENVATEC.Service.Interfaces;
using RENVATEC.Unity.Attributes;
using SPF.Client.Administration;

namespace RENVATEC.Service
{
    /// <summary>
    /// IMMSDataService over a RENVATECDao. One instance, and so one Dao with its SPF session and
    /// caches, lives in each ASP.NET session.
    /// </summary>
    [IoC(Lifetime = IocLifetime.Session)]
    public class MMSDataService : IMMSDataService
    {
        /// <summary>
        /// Every member of this instance calls through this one Dao; a constructor sets it once and
        /// nothing replaces it.
        /// </summary>
        private readonly RENVATECDao dao;
        /// <summary>
        /// Results of the flagged reads, under the key Read builds; values of different types share
        /// this table, and the operation name at the front of each key keeps one operation's cast
        /// from meeting another operation's result.
        /// </summary>
        private readonly Dictionary<string, object> reads = new Dictionary<string, object>();

        /// <summary>
        /// Without a Dao given, the service makes its own.
        /// </summary>
        public MMSDataService() : this(new RENVATECDao())
        {
        }

        /// <summary>
        /// Takes the Dao the service will use for its whole life.
        /// </summary>
        public MMSDataService(RENVATECDao dao)
        {
            this.dao = dao;
        }

        /// <summary>
        /// Returns what the last read with these arguments returned, unless fromServer is set or
        /// there was none: then reads again and keeps the result.
        /// </summary>
        private T Read<T>(bool fromServer, Func<T> read, params object[] arguments)
        {
            // Example: ("SearchCalibrationResults", "M1", start, end) gives
            // "SearchCalibrationResults|M1|" followed by each date in round-trip form. That form
            // keeps the ticks and the DateTimeKind, so dates differing in either give different
            // keys. Other arguments go through Convert.ToString, which turns a null into an empty
            // text; a list would become only its type name, so callers pass joined UIDs instead.
            string key = string.Join("|", arguments.Select(a => a is DateTime ? ((DateTime)a).ToString("o") : Convert.ToString(a)));
            object kept;
            // Kept results are returned as they are, the same objects as before, so a caller that
            // changes them also changes what the next read gets.
            if (!fromServer && reads.TryGetValue(key, out kept))
            {
                return (T)kept;
            }
            // A read that throws stores nothing, so the next call tries the server again; a null
            // result is kept and returned later like any other.
            T result = read();
            reads[key] = result;
            return result;
        }

        #region Session
        public RENVATECUser Login(RENVATECParameters parameter)
        {
            // Emptied before logging in so that reads kept for an earlier user of this session are
            // never answered to the new one.
            reads.Clear();
            // The file server, vault and debug settings reach the Dao ahead of the login call.
            dao.InitConfiguration(parameter.FileServerName, parameter.FileSiteName, parameter.VaultPath, parameter.DebugLevel, parameter.DebugLogDirectory);
            return dao.Login(parameter.UserName, parameter.Password, parameter.ServerName, parameter.SiteName, parameter.HostName,
                             RENVATECClient.RENVATECWeb, parameter.Culture, parameter.IsDomainAccount);
        }

        public void LogOut()
        {
            // Cleared before the Dao logs out, so if Logout throws, the kept reads are already
            // gone.
            reads.Clear();
            dao.Logout();
        }

        public SPFSession GetSPFSession() => dao.ReturnSessionInfo();
        public RENVATECUser GetCurrentUser() => dao.GetCurrentUser();
        public IList<PermissionType> GetLoginUserPermissions() => dao.GetLoginUserPermissions();
        /// <summary>
        /// These three account calls always identify the caller as the RENVATEC web client.
        /// </summary>
        public void LockUser(string userName, string serverName, string siteName) => dao.LockUser(userName, serverName, siteName, RENVATECClient.RENVATECWeb);
        public void SendVerification(string userName, string serverName, string siteName) => dao.SendVerification(userName, serverName, siteName, RENVATECClient.RENVATECWeb);
        public void ResetPasswordByVerification(string verificationCode, string newPassword, string serverName, string siteName) =>
            dao.ResetPasswordByVerification(verificationCode, newPassword, serverName, siteName, RENVATECClient.RENVATECWeb);
        public RENVATECOptions GetRENVATECOptions() => dao.GetRENVATECOptions();

        /// <summary>
        /// Returns the symbol of an ISO 4217 currency code (the names of the factories' production
        /// currency list), as a region using that currency writes it; an unknown code is returned
        /// as given.
        /// </summary>
        public string CurrencyCodeMapper(string currencyCode)
        {
            // A null or empty code gives an empty text, not the code back.
            if (string.IsNullOrEmpty(currencyCode))
            {
                return string.Empty;
            }
            // Scans the specific cultures in the order CultureInfo lists them and takes the first
            // whose region uses the code, comparing without regard to case; for "eur" that is the
            // first euro region found, whose CurrencySymbol is "€". Cultures for which RegionInfo
            // throws ArgumentException are skipped.
            RegionInfo region = CultureInfo.GetCultures(CultureTypes.SpecificCultures)
                .Select(c => { try { return new RegionInfo(c.Name); } catch (ArgumentException) { return null; } })
                .FirstOrDefault(r => r != null && string.Equals(r.ISOCurrencySymbol, currencyCode, StringComparison.OrdinalIgnoreCase));
            // An unmatched code, say "XYZ", is returned unchanged.
            return region == null ? currencyCode : region.CurrencySymbol;
        }
        #endregion

        #region Factories and machines
        public IList<RENVATECFactory> GetFactories() => dao.FactoryRepository;
        public void SetCurrentFactory(string factoryName) => dao.SetCurrentFactory(factoryName);
        public RENVATECFactory RefreshFactoryData(string factoryUID, bool isRefreshStatus) => dao.RefreshFactoryData(factoryUID, isRefreshStatus);
        public IList<RENVATECSubFactory> GetSubFactories(string factoryUid) => dao.GetSubFactories(factoryUid);

        /// <summary>
        /// The sub-factories below subFactoryUid in the factory's tree (the whole tree when it is
        /// empty), each with the UID of its parent, the factory or a sub-factory, in ParentFactoryUID.
        /// </summary>
        public IList<RENVATECSubFactory> GetSubFactoriesTree(string factoryUid, string subFactoryUid, bool isGetFromDB)
        {
            // Kept under "GetSubFactoriesTree" and factoryUid; isGetFromDB true reads the tree
            // again. The code takes each key to end with the node's own UID and treats what comes
            // before that as the parent's UID.
            Dictionary<string, RENVATECSubFactory> tree = Read(isGetFromDB, () => dao.GetSubFactoriesTree(factoryUid), "GetSubFactoriesTree", factoryUid);
            List<RENVATECSubFactory> nodes = tree.Select(p =>
            {
                // Example: key "F1S2" with UID "S2" gives parent "F1". The nodes are the kept
                // objects themselves, so every call sets the same value on them again.
                p.Value.ParentFactoryUID = p.Key.Substring(0, p.Key.Length - p.Value.UID.Length);
                return p.Value;
            }).ToList();
            // An empty or null subFactoryUid returns every node, each now carrying its parent UID.
            if (string.IsNullOrEmpty(subFactoryUid))
            {
                return nodes;
            }
            // Walks down level by level from subFactoryUid, which is not itself added to the
            // result.
            var below = new List<RENVATECSubFactory>();
            var parents = new HashSet<string> { subFactoryUid };
            List<RENVATECSubFactory> level;
            // Each round takes the nodes whose parent is in parents and that are not collected
            // yet. Without the !below.Contains test, later rounds would select the earlier levels
            // again, because their parents stay in the set, and the loop would not end. Example:
            // with S1 over S2 and S3, and S2 over S4, the rounds give [S2, S3], then [S4], then
            // nothing.
            while ((level = nodes.Where(n => parents.Contains(n.ParentFactoryUID) && !below.Contains(n)).ToList()).Count > 0)
            {
                below.AddRange(level);
                // The new level's UIDs become parents for the next round.
                level.ForEach(n => parents.Add(n.UID));
            }
            // If subFactoryUid is the parent of no node, the list is empty.
            return below;
        }

        public IList<RENVATECSubFactory> GetSubFactoryTreeByMachine(string machineUid) => dao.GetSubFactoryTreeByMachine(machineUid);
        public IList<RENVATECMachine> GetMachinesInFactoryTree(string factoryUid) => dao.GetMachinesInFactoryTree(factoryUid);

        /// <summary>
        /// The machine of the session's current factory with its programs; the Dao reads machines of
        /// the current factory only, so factoryUID must name it.
        /// </summary>
        public RENVATECMachine GetMachineData(string factoryUID, string machineUID) => dao.GetMachineData(machineUID);
        public void RelocateMachineToFactory(string machineUid, string factoryUid, string newMachineName) => dao.RelocateMachineToFactory(machineUid, factoryUid, newMachineName);
        public List<string> GetMachineCategories() => dao.MachineCategories;
        public List<string> GetMachineCategoryTypes(string categoryName) => dao.GetMachineCategoryTypes(categoryName);
        public List<string> GetFactoryProductionCurrencyList() => dao.FactoryProductionCurrencyList;
        public RENVATECMachineCalibrationTask GetMachineCalibrationTask(string machineUid) => dao.GetMachineCalibrationTask(machineUid);
        public bool IsMachineCreatedCalibrationTask(string machineUid) => dao.IsMachineCreatedCalibrationTask(machineUid);
        #endregion

        #region Programs
        /// <summary>
        /// The programs of the session's current factory.
        /// </summary>
        public List<RENVATECProgram> GetFactoryPrograms(string factoryUID, bool isCacheData) =>
            Read(!isCacheData, () => dao.GetFactoryPrograms(), "GetFactoryPrograms", factoryUID);
        public RENVATECProgram GetProgramData(string programUidOrName, string programVersion) => dao.GetProgramData(programUidOrName, programVersion);
        public void SetProgramData(string programUID, List<RENVATECFile> files, List<RENVATECFile> restoreFiles, List<RENVATECFactory> factories) =>
            dao.SetProgramData(programUID, files, restoreFiles, factories);
        public void SetProgramsMachinesRel(List<RENVATECProgram> programs, List<RENVATECMachine> machines) => dao.SetProgramsMachinesRel(programs, machines);
        public void SetProgramMachineRel(string programUID, string machineUID, bool isAddRelationship) => dao.SetProgramMachineRel(programUID, machineUID, isAddRelationship);
        public RENVATECPartProgramSchedulerTask GetProgramScheduler() => dao.GetProgramScheduler();
        public IList<RENVATECFile> GetProgramTerminatedFiles(string programUID) => dao.GetProgramTerminatedFiles(programUID);
        public List<string> DownloadProgram(string programUID, string machineUID) => dao.DownloadProgram(programUID, machineUID);
        /// <summary>
        /// Uses the Dao's one-argument DownloadProgram; the download for one machine is the
        /// two-argument DownloadProgram above.
        /// </summary>
        public List<string> DownloadProgramFiles(string programUID) => dao.DownloadProgram(programUID);
        public void RunProgramDownloadTask(bool isFilesInCurrentFactory, string programUID) => dao.RunProgramDownloadTask(isFilesInCurrentFactory, programUID);
        #endregion

        #region Users and roles
        public IList<RENVATECUser> GetUsers() => dao.UserRepository;
        public IList<RENVATECUser> GetUsersByRole(string roleName) => dao.GetUsersByRole(roleName);
        public RENVATECUser GetUserByName(string userName) => dao.GetUserByName(userName);
        public RENVATECUser GetUserData(string userUidOrName) => dao.GetUserData(userUidOrName);
        public void SetUserFactoryRestrict(string userUID, List<RENVATECFactory> factories) => dao.SetUserFactoryRestrict(userUID, factories);
        /// <summary>
        /// Only the role UIDs are handed to the Dao.
        /// </summary>
        public void SetUserRoles(string userUid, List<RENVATECRole> roles) => dao.SetUserRoles(userUid, roles.Select(r => r.UID).ToList());
        public IList<RENVATECRole> GetRENVATECRoles() => dao.GetRENVATECRoles();

        /// <summary>
        /// The user's roles that are RENVATEC roles; none for an empty user UID.
        /// </summary>
        public IList<RENVATECRole> GetUserRENVATECRoles(string userUid)
        {
            // A null from the Dao gives an empty list rather than null.
            IList<RENVATECRole> userRoles = dao.GetUserRoles(userUid);
            if (userRoles == null)
            {
                return new List<RENVATECRole>();
            }
            // Collecting the RENVATEC role UIDs in a set checks each user role with one lookup;
            // roles are matched by UID, not by object.
            var renvatecRoles = new HashSet<string>(dao.GetRENVATECRoles().Select(r => r.UID));
            // The user's order of roles is kept.
            return userRoles.Where(r => renvatecRoles.Contains(r.UID)).ToList();
        }
        #endregion

        #region Reports
        public IList<RENVATECReportData> CreateMachineUsingDetailChartData(string machineUID, DateTime startDate, DateTime endDate) =>
            dao.CreateMachineUsingDetailChartData(machineUID, startDate, endDate);
        public IList<RENVATECExecuteRecord> CreateMachineUsingDetailTextData(string machineUID, DateTime startDate, DateTime endDate, bool isGetFromDB) =>
            Read(isGetFromDB, () => dao.CreateMachineUsingDetailTextData(machineUID, startDate, endDate), "CreateMachineUsingDetailTextData", machineUID, startDate, endDate);
        public IList<RENVATECReportData> CreateMachineUsingPieChartData(string machineUID, string startDate, string endDate, string workTime) =>
            dao.CreateMachineUsingPieChartData(machineUID, startDate, endDate, workTime);
        public IList<RENVATECReportData> CreateMachineStatusTimeLineData(string machineUID, DateTime startDate, DateTime endDate) =>
            dao.CreateMachineStatusTimeLineData(machineUID, startDate, endDate);
        public IList<RENVATECReportData> CreateMachineUsingRateChartData(List<RENVATECMachine> machines, string startDate, string endDate, string workTime) =>
            dao.CreateMachineUsingRateChartData(machines, startDate, endDate, workTime);
        public IList<RENVATECReportData> CreateMachineUsingEffectiveChartData(List<RENVATECMachine> machines, string startDate, string endDate, string workTime) =>
            dao.CreateMachineUsingEffectiveChartData(machines, startDate, endDate, workTime);
        public IList<RENVATECReportData> CreateMachineStatusHours(List<RENVATECMachine> machines, string startDate, string endDate, string workTime) =>
            dao.CreateMachineStatusHours(machines, startDate, endDate, workTime);
        public IList<RENVATECOeeData> CreateMachinesOeeData(List<RENVATECMachine> machines, string startDate, string endDate) =>
            dao.CreateMachinesOeeData(machines, startDate, endDate);
        public RENVATECOeeData CreateFactoryOeeData(string factoryUid, string startDate, string endDate) => dao.CreateFactoryOeeData(factoryUid, startDate, endDate);
        public IList<RENVATECReportData> CreateUserRateChartData(List<RENVATECUser> users, DateTime startDate, DateTime endDate, string workTimeUnit) =>
            dao.CreateUserRateChartData(users, startDate, endDate, workTimeUnit);
        public IList<RENVATECReportData> CreateMeasurementQualifiedChartData(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate) =>
            dao.CreateMeasurementQualifiedChartData(machines, startDate, endDate);
        public IList<RENVATECReportData> CreateMeasurementQualifiedChartDataByFilter(string dateFilter) => dao.CreateMeasurementQualifiedChartDataByFilter(dateFilter);
        public IList<RENVATECFactory> CreateFactoriesDashboardReportData(string dateFilter) => dao.CreateFactoriesDashboardReportData(dateFilter);
        public IList<RENVATECReportData> CreateDevicePerformanceDataForFactories(string dateFilter) => dao.CreateDevicePerformanceDataForFactories(dateFilter);
        public IList<RENVATECReportData> CreateOperatorPerformanceDataForFactories(string dateFilter) => dao.CreateOperatorPerformanceDataForFactories(dateFilter);

        /// <summary>
        /// The notifications created in the last given number of days.
        /// </summary>
        public IList<RENVATECInfoNotify> GetNotifications(int days) => dao.GetInfoNotifyRecentDays(DateTime.UtcNow.AddDays(-days), DateTime.UtcNow);

        /// <summary>
        /// Machines enter the key as their UIDs joined by commas, so the same machines in a
        /// different order read again; a null list gives a null argument, which the key writes as
        /// empty.
        /// </summary>
        public IList<RENVATECReport> SearchMeasurementReport(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate, bool isGetFromDB) =>
            Read(isGetFromDB, () => dao.SearchMeasurementReport(machines, startDate, endDate),
                 "SearchMeasurementReport", machines == null ? null : string.Join(",", machines.Select(m => m.UID)), startDate, endDate);
        public IList<RENVATECReport> SearchMeasurementReportByCount(string queryCount) => dao.SearchMeasurementReportByCount(queryCount);
        public IList<RENVATECFile> SearchCalibrationResults(string machineUid, DateTime startDate, DateTime endDate, bool isGetFromDB) =>
            Read(isGetFromDB, () => dao.SearchCalibrationResults(machineUid, startDate, endDate), "SearchCalibrationResults", machineUid, startDate, endDate);
        public IList<RENVATECFile> SearchCalibrationResultsByCount(string machineUid, string queryCount) => dao.SearchCalibrationResultsByCount(machineUid, queryCount);

        /// <summary>
        /// The activities of the users between the dates, the newest first when asked.
        /// </summary>
        public IList<RENVATECActivity> SearchLogData(DateTime startDate, DateTime endDate, List<RENVATECUser> users, string keyword, bool isGetFromDB, bool isNewestFirst)
        {
            // keyword and the users' UIDs are both in the key, but isNewestFirst is not, so the
            // kept list always stays in the Dao's own order.
            IList<RENVATECActivity> activities = Read(isGetFromDB, () => dao.SearchLogData(startDate, endDate, users, keyword),
                "SearchLogData", users == null ? null : string.Join(",", users.Select(u => u.UID)), keyword, startDate, endDate);
            // Sorting builds a new list by OperationDate, latest first, and leaves the kept one
            // untouched; a null read is returned as null.
            return activities != null && isNewestFirst ? activities.OrderByDescending(a => a.OperationDate).ToList() : activities;
        }

        /// <summary>
        /// The report is the Dao's completed workflows for the name and dates, kept under those
        /// three values.
        /// </summary>
        public List<RENVATECWorkflow> CreateCompletedWorkflowReportData(DateTime startDate, DateTime endDate, string workflowName, bool isGetFromDB) =>
            Read(isGetFromDB, () => dao.GetCompletedWorkflows(startDate, endDate, workflowName), "CreateCompletedWorkflowReportData", workflowName, startDate, endDate);
        public string GetFileUrl(string modelUid, bool isReport) => dao.GetFileUrl(modelUid, isReport);
        #endregion

        #region Products
        public IList<RENVATECPart> GetProducts() => dao.GetProducts();
        public IList<RENVATECPart> GetProducts(string productId) => dao.GetProducts(productId);
        #endregion

        #region Workflows
        public List<RENVATECWorkflow> GetWorkflows() => dao.GetWorkflows();
        public List<RENVATECWorkflowStep> GetWorkflowSteps(string workflowUid, bool isCompletedWorkflow, bool isAllowEdit) => dao.GetWorkflowSteps(workflowUid, isCompletedWorkflow, isAllowEdit);
        public void DeleteWorkflow(string workflowUid, string workflowObjectUid) => dao.DeleteWorkflow(workflowUid, workflowObjectUid);
        public void PauseResumeWorkflow(string workflowUid, string workflowObjectUid, WorkflowStatus status) => dao.PauseResumeWorkflow(workflowUid, workflowObjectUid, status);
        public List<RENVATECWorkflowStep> GetMyWorkflowSteps() => dao.GetMyWorkflowSteps();
        public IList<RENVATECWorkflowStepAction> GetActionsForMyTask(string workflowStepUid) => dao.SwitchRENVATECWorkflowStepForMyTask(workflowStepUid);
        public void PerformWorkflowStep(string workflowStepUid, int workflowStepActionType, string comments, string msgToNextStep) =>
            dao.PerformWorkflowStep(workflowStepUid, workflowStepActionType, comments, msgToNextStep);
        public void ReassignWorkflowStep(string workflowStepUid, IList<string> assignToObjectUids) => dao.ReassignWorkflowStep(workflowStepUid, assignToObjectUids);

        /// <summary>
        /// Writes the workflow before its step; if the first update throws, the step is not
        /// written.
        /// </summary>
        public void UpdateWorkflow(RENVATECWorkflow workflow, RENVATECWorkflowStep workflowStep)
        {
            dao.Update(workflow);
            dao.Update(workflowStep);
        }

        public bool GetObjWorkflowIsActive(string objUid) => dao.IsObjectWorkflowActive(objUid);
        public IList<RENVATECWorkflow> GetObjWorkflowTemplates(string objUid) => dao.GetObjWorkflowTemplates(objUid);
        public IList<RENVATECWorkflow> GetWorkflowTemplatesForInterface(string objInterface) => dao.GetWorkflowTemplatesForInterface(objInterface);
        public IList<RENVATECWorkflowStep> GetActiveWorkflowSteps(string objUid) => dao.GetActiveWorkflowSteps(objUid);
        public void AttachWorkflowToObject(string objUid, string workflowTemplateUid, Dictionary<string, string> stepsReassignToUsers) =>
            dao.AttachWorkflowToObject(objUid, workflowTemplateUid, stepsReassignToUsers);
        public bool IsObjectInWorkflow(string objectUid) => dao.IsObjectInWorkflow(objectUid);
        public LanreFenApplication GetWorkflowStepApplication(string workflowStepUid) => dao.GetWorkflowStepApplication(workflowStepUid);
        public List<RENVATECWorkflowChecklistItem> GetWorkflowChecklistItems(string workflowStepUid) => dao.GetWorkflowStepChecklistItems(workflowStepUid);
        public void SaveWorkflowChecklistItems(List<RENVATECWorkflowChecklistItem> checklistItems, string workflowStepUid) => dao.SaveWorkflowChecklistItems(checklistItems, workflowStepUid);
        #endregion

        #region Workflow templates
        public List<WorkflowTemplate> GetWorkflowTemplates() => dao.GetWorkflowTemplates();
        /// <summary>
        /// The Dao returns three parts: steps, accept routes and reject routes. Only the steps are
        /// used here, while GetWorkflowAcceptSteps and GetWorkflowRejectSteps call the same method
        /// once per template and take the second and third parts.
        /// </summary>
        public List<WorkflowTemplateStep> GetWorkflowTemplateStepsByUID(string templateUid) => dao.GetWorkflowTemplateStepsByUID(templateUid).Item1;

        /// <summary>
        /// The accept routes of the steps of every template.
        /// </summary>
        public List<WorkflowAcceptStep> GetWorkflowAcceptSteps() =>
            dao.GetWorkflowTemplates().SelectMany(t => dao.GetWorkflowTemplateStepsByUID(t.UID).Item2).ToList();

        /// <summary>
        /// The reject routes of the steps of every template.
        /// </summary>
        public List<WorkflowRejectStep> GetWorkflowRejectSteps() =>
            dao.GetWorkflowTemplates().SelectMany(t => dao.GetWorkflowTemplateStepsByUID(t.UID).Item3).ToList();

        public List<WorkflowRecipient> GetWorkflowRecipients() => dao.GetWorkflowRecipients();
        public List<WorkflowStepDefinition> GetWorkflowStepDefinitions() => dao.GetWorkflowStepDefinitions();
        public List<WorkflowStepApplication> GetWorkflowStepApplications() => dao.GetWorkflowStepApplications();
        public List<WorkflowTemplateType> GetWorkflowTemplateTypes() => dao.GetWorkflowTemplateTypes();
        public List<WorkflowStepType> GetWorkflowStepTypes() => dao.GetWorkflowStepTypes();
        public List<WorkflowTemplateStepStatus> GetWorkflowTemplateStepStatuses() => dao.GetWorkflowTemplateStepStatuses();
        public List<WorkflowChecklist> GetWorkflowChecklists() => dao.GetWorkflowChecklists();
        public List<WorkflowChecklistItem> GetWorkflowChecklistItems() => dao.GetWorkflowChecklistItems();
        public List<WorkflowStepClass> GetWorkflowStepClasses() => dao.GetWorkflowStepClasses();
        public List<WorkflowEmailDef> GetWorkflowEmailDefinitions() => dao.GetWorkflowEmailDefinitions();
        public List<WorkflowReceiptReason> GetWorkflowReceiptReasons() => dao.GetWorkflowReceiptReasons();
        #endregion

        #region Saving entities
        /// <summary>
        /// The lambdas take dynamic, so the Dao overload that runs is chosen at run time from the
        /// entity's actual type, not from object.
        /// </summary>
        public void Save(object entity) => Apply("Save", entity, e => dao.Save(e));
        public void Update(object entity) => Apply("Update", entity, e => dao.Update(e));
        public void Delete(object entity) => Apply("Delete", entity, e => dao.Delete(e));

        /// <summary>
        /// Calls the Dao's overload for the entity's own type.
        /// </summary>
        private static void Apply(string operation, object entity, Action<dynamic> call)
        {
            try
            {
                // Only a failed binding is turned into NotSupportedException, such as "Update is
                // not available for Foo." for a type with no Update overload; exceptions thrown
                // inside the Dao call pass through unchanged.
                call(entity);
            }
            catch (RuntimeBinderException ex)
            {
                throw new NotSupportedException(operation + " is not available for " + entity.GetType().Name + ".", ex);
            }
        }
        #endregion
    }
}
