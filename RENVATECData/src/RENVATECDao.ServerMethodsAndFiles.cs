/*
 * Sends named requests to an SPF server through the session `_spfSessionData` and turns the
 * replies into domain models, object dictionaries, structured collections or XML. Most request
 * wrappers build a ServerRequest, add query elements, and hand it to ServerRequestToList,
 * ServerRequestToDictionary, ServerRequestToXml or ServerRequestExecute, passing errors to
 * ThrowException. The factory report wrappers instead return null on any error. Lazy caches in
 * `_renvatecViewUrl`, `_renvatecOptionsRepository` and `_renvatecProbRepository` are filled on
 * first use and reused afterwards. File helpers compress local files and upload them, either
 * through UploadFile or straight to a vault's file service, while the options and prob methods
 * create, commit and refresh server objects from their models.
 */
using RENVATECStrings.Properties;
using SPF;
using SPF.Client;
using SPF.Client.Administration;
using SPF.Client.Exceptions;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Xml;
using System.IO;
using RENVATEC.Common;

namespace RENVATEC.Data
{
    /// <summary>
    /// Use em as a DAO layer to handle all RENVATEC transactions with SPF server.
    /// </summary>
    public partial class RENVATECDao
    {
        #region Partial Helper methods
        /// <summary>
        /// Attaches a RENVATECUser wrapper for objUser to linkedIn, and does nothing when either
        /// argument is null.
        /// </summary>
        private void AssignLinkedInUser(RENVATECLinkedIn linkedIn, IObject objUser)
        {
            if (linkedIn == null || objUser == null)
            {
                return;
            }
            //if the user already cached.
            if (linkedIn.RENVATECUser != null && linkedIn.RENVATECUser.UID != objUser.UID || linkedIn.RENVATECUser == null)
            {
                // Because && binds tighter than ||, the condition reads as (user set and UIDs
                // differ) or (no user set). A new wrapper is built only in those cases, so
                // repeated calls with the same user keep the existing instance.
                linkedIn.RENVATECUser = new RENVATECUser(objUser);
            }
        }
        /// <summary>
        /// Resolves objProgram to a RENVATECProgram and records it on machine through a new
        /// RENVATECMachineProgramRel. It returns quietly on null arguments or when
        /// GetProgramByObject yields null.
        /// </summary>
        private void AssignMachineProgram(RENVATECMachine machine, IObject objProgram, bool isNewProgram = false)
        {
            if (machine == null || objProgram == null)
            {
                return;
            }
            // A newly created program expands its relations from the Latest source only. Any other
            // program uses All.
            ExpandRelationSource expandRelationSource = isNewProgram ? ExpandRelationSource.Latest : ExpandRelationSource.All;
            RENVATECProgram program = GetProgramByObject(objProgram, expandRelationSource);
            if (program == null)
            {
                return;
            }
            // Each call appends a new relation without checking existing ones, so passing the same
            // program twice gives two entries.
            RENVATECMachineProgramRel machineProgramRel = new RENVATECMachineProgramRel(machine, program);
            machine.RENVATECMachineProgramRels.Add(machineProgramRel);
        }

        /// <summary>
        /// Builds a RENVATECBatchProgram from objBatchProgram and fills it with the programs
        /// reached through the relationship entries in lobjProgramsToSort. Any null argument makes
        /// it return without adding anything.
        /// </summary>
        private void AssignMachineBatchProgram(RENVATECMachine machine, IObject objBatchProgram, IObjectDictionary lobjProgramsToSort)
        {
            if (machine == null || objBatchProgram == null || lobjProgramsToSort == null)
            {
                return;
            }
            IList<RENVATECProgram> programs = new List<RENVATECProgram>();
            // Sorting by OrderValue on IRel before enumerating decides the order of RENVATECPrograms in
            // the batch program.
            lobjProgramsToSort.Sort("IRel", "OrderValue");
            IObjectEnumerator enumerator = lobjProgramsToSort.GetEnumerator();
            while (enumerator.MoveNext())
            {
                // Each entry is read through its IRel interface, and the object at End2 of that
                // relationship is taken as the program.
                IObject objProgram = (enumerator.Value.Interfaces["IRel"] as IRel).GetEnd2();
                if (objProgram != null)
                {
                    // Each program is looked up again by name and RENVATECProgramVersion, so a program
                    // with no match on the server is dropped from the batch.
                    RENVATECProgram program = GetProgramByName(objProgram.Name, objProgram.Interfaces["IMMSProgram"].Properties["RENVATECProgramVersion"].ToString());
                    if (program != null)
                    {
                        programs.Add(program);
                    }
                }
            }
            // The batch program is added to the machine even when none of its programs resolved,
            // giving an empty RENVATECPrograms list.
            RENVATECBatchProgram batchProgram = new RENVATECBatchProgram(objBatchProgram);
            batchProgram.RENVATECPrograms = programs;
            machine.RENVATECBatchPrograms.Add(batchProgram);
        }

        /// <summary>
        /// Asks the server, through the RENVATECFeatureLicenseCheck request with LicenseFunction
        /// CheckIn, to check in the license for featureID, and returns the server's boolean answer.
        /// </summary>
        private bool FeatureLicenseCheckIn(int featureID)
        {
            try
            {
                ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECFeatureLicenseCheck");
                loRequest.AddQueryElement("LicenseFunction", "CheckIn");
                loRequest.AddQueryElement("LicenseFeature", featureID.ToString());

                // Failures the request reports are raised as the exception it builds. Execution
                // stops there and no result is parsed.
                loRequest.Execute();

                if (loRequest.HasFailures())
                {
                    throw loRequest.GetFailureException();
                }

                // A reply without a /Reply/Result node makes SelectSingleNode return null, so
                // reading InnerText throws a NullReferenceException, which the catch rethrows.
                string result = loRequest.Response.SelectSingleNode("/Reply/Result").InnerText;
                bool boolResult = false;
                // Boolean.TryParse is case-insensitive and trims whitespace, so "TRUE" gives true.
                // Text that is not a boolean word, such as "1" or "", leaves boolResult false.
                Boolean.TryParse(result, out boolResult);
                return boolResult;
            }
            catch (Exception detailException)
            {
                throw detailException;
            }
        }

        /// <summary>
        /// Same exchange as FeatureLicenseCheckIn but with LicenseFunction CheckOut. A non-boolean
        /// result also yields false.
        /// </summary>
        private bool FeatureLicenseCheckOut(int featureID)
        {
            try
            {
                bool boolResult = false;
                ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECFeatureLicenseCheck");
                loRequest.AddQueryElement("LicenseFunction", "CheckOut");
                loRequest.AddQueryElement("LicenseFeature", featureID.ToString());

                loRequest.Execute();

                if (loRequest.HasFailures())
                {
                    throw loRequest.GetFailureException();
                }

                string result = loRequest.Response.SelectSingleNode("/Reply/Result").InnerText;
                Boolean.TryParse(result, out boolResult);
                return boolResult;
            }
            catch (Exception detailException)
            {
                throw detailException;
            }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Requests the machines of one factory tree as a structured collection.
        /// </summary>
        private StructuredObjectCollection RENVATECGetAllMachinesInFactoryTrees(string factoryUid)
        {
            ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECGetAllMachinesInFactoryTrees");
            // A null or empty factoryUid sends the request with no FactoryUID element at all.
            if (!string.IsNullOrEmpty(factoryUid))
                loRequest.AddQueryElement("FactoryUID", factoryUid);
            return ServerRequestToList(loRequest);
        }

        /// <summary>
        /// Same request as the single-UID overload but with one FactoryUID element per usable UID.
        /// </summary>
        private StructuredObjectCollection RENVATECGetAllMachinesInFactoryTrees(List<string> factoryUids)
        {
            ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECGetAllMachinesInFactoryTrees");
            // Null or empty UIDs are skipped, so ["A", "", "B"] sends two elements and an empty
            // list sends none. A null list throws when foreach starts.
            foreach (string factoryUid in factoryUids)
                if (!string.IsNullOrEmpty(factoryUid))
                    loRequest.AddQueryElement("FactoryUID", factoryUid);
            return ServerRequestToList(loRequest); ;
        }

        /// <summary>
        /// Uses the same request name as the tree methods, but asks for ResultFormat Flat and
        /// returns an object dictionary instead of a structured collection.
        /// </summary>
        private IObjectDictionary GetAllMachinesInFactory(string factoryUid)
        {
            ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECGetAllMachinesInFactoryTrees");
            if (!string.IsNullOrEmpty(factoryUid))
                loRequest.AddQueryElement("FactoryUID", factoryUid);
            loRequest.AddQueryElement("ResultFormat", "Flat");
            return ServerRequestToDictionary(loRequest);
        }

        /// <summary>
        /// Fetches the products of a plant with fixed scope and access settings, serialized as
        /// IObject. A null is returned only when ThrowException returns normally.
        /// </summary>
        private IObjectDictionary RENVATECGetProductsFiltered(string factoryUid)
        {
            try
            {
                ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECGetProductsFiltered");
                loRequest.AddQueryElement("RENVATECDataScopeType", "OnlyPrivateScope");
                loRequest.AddQueryElement("RENVATECDataAccessType", "BothPublicPrivateAccess");
                // factoryUid is added as given, with no empty check, unlike the factory tree
                // methods.
                loRequest.AddQueryElement("PlantUID", factoryUid);
                loRequest.AddQueryElement("SerializeAs", "IObject");
                return ServerRequestToDictionary(loRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Requests the assembly line for productId with ProductLevel fixed at "2".
        /// </summary>
        private StructuredObjectCollection RENVATECGetAssemblyLine(string productId)
        {
            try
            {
                ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECGetAssemblyLine");
                loRequest.AddQueryElement("ProductID", productId);
                loRequest.AddQueryElement("ProductLevel", "2");
                return ServerRequestToList(loRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Finds objects of the class definition named by modelClassName that match the given
        /// keywords.
        /// </summary>
        private IObjectDictionary RENVATECGetObjectsByKeywords(string modelClassName, List<string> keywords)
        {
            try
            {
                ServerRequest loRequest = new ServerRequest(_spfSessionData, "RENVATECGetObjectsByKeywords");
                loRequest.AddQueryElement("ClassDefUID", modelClassName);
                // Each non-empty keyword becomes its own Keyword element. A null keywords list
                // throws here and is passed to ThrowException.
                foreach (string keyword in keywords)
                {
                    if (!string.IsNullOrEmpty(keyword))
                    {
                        loRequest.AddQueryElement("Keyword", keyword);
                    }
                }
                return ServerRequestToDictionary(loRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Requests the tasks of userName for toolType. Both values are sent unchecked.
        /// </summary>
        private StructuredObjectCollection MESGetTasksByUser(string userName, string toolType)
        {
            try
            {
                ServerRequest loRequest = new ServerRequest(_spfSessionData, "MESGetTasksByUser");
                loRequest.AddQueryElement("UserName", userName);
                loRequest.AddQueryElement("ToolType", toolType);
                return ServerRequestToList(loRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }


        /// <summary>
        /// Requests the routines of one factory by UID, returned as a dictionary.
        /// </summary>
        private IObjectDictionary RENVATECFactoryGetRoutines(string factoryUID)
        {
            try
            {
                ServerRequest loRequest = new ServerRequest(_spfSessionData, "RENVATECFactoryGetRoutines");
                loRequest.AddQueryElement("FactoryUID", factoryUID);
                return ServerRequestToDictionary(loRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Requests the plans attached to the task with UID strTaskUID.
        /// </summary>
        private IObjectDictionary MESGetPlansByTask(string strTaskUID)
        {
            try
            {
                ServerRequest loRequest = new ServerRequest(_spfSessionData, "MESGetPlansByTask");
                loRequest.AddQueryElement("TaskUID", strTaskUID);
                return ServerRequestToDictionary(loRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// This method return the URL for RENVATEC View UI.
        /// </summary>
        private string GetViewURL()
        {
            try
            {
                // The view URL is fetched from the server once and cached in _renvatecViewUrl; an empty
                // reply leaves the cache empty so the next call asks again.
                if (string.IsNullOrEmpty(_renvatecViewUrl))
                {
                    ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECGetRENVATECViewURL");
                    loRequest.Execute();

                    // The ?. operator leaves the cache null when the reply has no ViewURL node.
                    _renvatecViewUrl = loRequest.Response.SelectSingleNode(".//Reply/ViewURL")?.InnerText;
                    if (!string.IsNullOrEmpty(_renvatecViewUrl))
                    {
                        _renvatecViewUrl = "http://" + _spfConnection.Servers.SelectedServer.WebHost + _renvatecViewUrl;
                    }
                }
                return _renvatecViewUrl;
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Returns the factory report XML for the range, or null when there is no session or when
        /// any exception occurs. Failures are swallowed here instead of going to ThrowException.
        /// </summary>
        private XmlDocument RENVATECWebGetFactoriesReportDataPerDay(DateTime startDate, DateTime endDate, string dateTimeUnit)
        {
            if (_spfSessionData == null)
            {
                return null;
            }

            try
            {
                ServerRequest request = new ServerRequest(_spfSessionData, "RENVATECWebGetFactoriesReportDataPerDay");
                request.AddQueryElement("StartDate", DateTimeToSPFString(startDate));
                request.AddQueryElement("EndDate", DateTimeToSPFString(endDate));
                request.AddQueryElement("DateTimeUnit", dateTimeUnit);
                return ServerRequestToXml(request);
            }
            catch (Exception)
            {
            }

            return null;
        }

        /// <summary>
        /// Returns machine status data for the factories, or null when there is no session or the
        /// request throws.
        /// </summary>
        private StructuredObjectCollection RENVATECGetMachineStatusDataForFactories()
        {
            if (_spfSessionData == null)
            {
                return null;
            }

            try
            {
                ServerRequest request = new ServerRequest(_spfSessionData, "RENVATECGetMachineStatusDataForFactories");
                return ServerRequestToList(request);
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// Sends the start day as yyyyMMdd plus a count of whole days. Any exception yields null.
        /// </summary>
        private StructuredObjectCollection RENVATECGetMachinesUtilizationForFactories(DateTime startDate, DateTime endDate)
        {
            if (_spfSessionData == null)
            {
                return null;
            }

            try
            {
                ServerRequest request = new ServerRequest(_spfSessionData, "RENVATECGetMachinesUtilizationForFactories");
                request.AddQueryElement("StartDate", startDate.ToString("yyyyMMdd"));
                // TimeSpan.Days truncates, so an end 7 days and 12 hours after the start sends
                // "7". An end before the start gives a negative count.
                request.AddQueryElement("ReportDays", (endDate - startDate).Days.ToString());
                return ServerRequestToList(request);
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// Same date handling as the machine utilization request, but for users. A start-to-end
        /// span under one day sends "0".
        /// </summary>
        private StructuredObjectCollection RENVATECGetUsersUtilizationForFactories(DateTime startDate, DateTime endDate)
        {
            if (_spfSessionData == null)
            {
                return null;
            }

            try
            {
                ServerRequest request = new ServerRequest(_spfSessionData, "RENVATECGetUsersUtilizationForFactories");
                request.AddQueryElement("StartDate", startDate.ToString("yyyyMMdd"));
                request.AddQueryElement("ReportDays", (endDate - startDate).Days.ToString());
                return ServerRequestToList(request);
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// Loads one machine status record for the named factory and machine. The record node is
        /// sent as-is next to the two names.
        /// </summary>
        private void RENVATECAssetDataLoader(string factoryName, string machineName, XmlNode pnodMachineStatusRecord)
        {
            try
            {
                ServerRequest loRequest = new ServerRequest(_spfSessionData, "RENVATECAssetDataLoader");
                loRequest.AddQueryElement("FactoryName", factoryName);
                loRequest.AddQueryElement("MachineName", machineName);
                loRequest.AddQueryElement(pnodMachineStatusRecord);

                ServerRequestExecute(loRequest);
            }
            catch (Exception detailException)
            {
                ThrowException(detailException);
            }
        }

        /// <summary>
        /// Runs a query, not a named server request, for objects with the IMMSRole and ISPFRole
        /// interfaces and a Name pattern of "*".
        /// </summary>
        private IObjectDictionary GetRENVATECClientRoles()
        {
            try
            {
                QueryRequest loRequest = new QueryRequest(_spfSessionData, false);
                loRequest.AddQueryInterface("IMMSRole");
                loRequest.AddQueryInterface("ISPFRole");
                loRequest.AddQueryProperty("Name", "*");
                return loRequest.ExecuteQuery().IObjectDictionary; ;
            }
            catch (Exception detailException)
            {
                ThrowException(detailException);
            }
            return null;
        }

        /// <summary>
        /// Sends the user UID and the role UIDs to RENVATECSetUserRoles. Execution goes through
        /// ServerRequestExecute.
        /// </summary>
        private void SetRolesForUser(string userUid, List<string> roleUids)
        {
            try
            {
                ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECSetUserRoles");
                loRequest.AddQueryElement("UserUID", userUid);
                // One RoleUID element is added per entry, empty strings included. An empty list
                // sends only the UserUID.
                foreach (var rolUid in roleUids)
                {
                    loRequest.AddQueryElement("RoleUID", rolUid);
                }
                ServerRequestExecute(loRequest);
            }
            catch (Exception detailException)
            {
                ThrowException(detailException);
            }
        }

        /// <summary>
        /// Returns the roles of one user. No try/catch here, so errors reach the caller directly.
        /// </summary>
        private IObjectDictionary GetRENVATECUserRoles(string userUid)
        {
            ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECGetUserRoles");
            loRequest.AddQueryElement("UserUID", userUid);
            return ServerRequestToDictionary(loRequest);
        }

        /// <summary>
        /// Returns the users holding pobjRole, limited to one factory only when pstrFactoryUID is
        /// non-empty.
        /// </summary>
        private IObjectDictionary RENVATECGetUsersForRoleInConfig(IObject pobjRole, string pstrFactoryUID = "")
        {
            ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECGetUsersForRoleInConfig");
            // The role's object node is embedded in the request, so a null pobjRole throws here.
            loRequest.AddQueryElement(pobjRole.GetObjectNode());
            if (!String.IsNullOrEmpty(pstrFactoryUID))
            {
                loRequest.AddQueryElement("FactoryUID", pstrFactoryUID);
            }
            return ServerRequestToDictionary(loRequest);
        }

        /// <summary>
        /// Requests all roles, with the IncludeMangedRoles flag sent as "TRUE".
        /// </summary>
        private StructuredObjectCollection RENVATECGetRoles()
        {
            ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECGetRoles");
            loRequest.AddQueryElement("IncludeMangedRoles", "TRUE");
            return ServerRequestToList(loRequest);
        }

        /// <summary>
        /// Deletes a factory and its data on the server. pstrDeleteTranslation is sent as the
        /// DeleteTransition value, which is "Terminated" unless the caller passes another.
        /// </summary>
        private void DeleteFactoryWithData(string factoryUid, string pstrDeleteTranslation = "Terminated")
        {
            try
            {
                ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECDeleteFactoryWithData");
                loRequest.AddQueryElement("FactoryUID", factoryUid);
                loRequest.AddQueryElement("DeleteTransition", pstrDeleteTranslation);
                ServerRequestExecute(loRequest);
            }
            catch (Exception detailException)
            {
                ThrowException(detailException);
            }

        }

        private IObjectDictionary RENVATECGetClientMethods()
        {
            ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECGetClientMethods");
            return ServerRequestToDictionary(loRequest);
        }

        /// <summary>
        /// Moves a machine to another factory and renames it only when newMachineName is non-empty.
        /// Errors are not caught here.
        /// </summary>
        private void RENVATECMoveMachine(string machineUid, string factoryUid, string newMachineName)
        {
            ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECMoveMachine");
            loRequest.AddQueryElement("NewFactoryUID", factoryUid);
            loRequest.AddQueryElement("MachineUID", machineUid);

            if (!string.IsNullOrEmpty(newMachineName))
                loRequest.AddQueryElement("NewMachineName", newMachineName);

            ServerRequestExecute(loRequest);
        }

        /// <summary>
        /// Requests a workflow report. Only completed-workflow reports carry a name filter and a
        /// date range.
        /// </summary>
        private StructuredObjectCollection RENVATECGetWorkflowsReport(bool isCompletedWorkflow, DateTime startDate, DateTime endDate, string workflowName)
        {
            try
            {
                ServerRequest loRequest = _spfSessionData.CreateRequest("RENVATECGetWorkflowsReport");
                // When isCompletedWorkflow is false, the dates and name are ignored and the
                // request goes out with no query elements.
                if (isCompletedWorkflow)
                {
                    // The name is wrapped in % signs, so "Pump" is sent as "%Pump%" and a null
                    // name as "%%".
                    loRequest.AddQueryElement("WorkflowName", "%" + workflowName + "%");
                    loRequest.AddQueryElement("CompletedStartDate", DateTimeToSPFString(startDate));
                    loRequest.AddQueryElement("CompletedEndDate", DateTimeToSPFString(endDate));
                }
                return ServerRequestToList(loRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Returns the workflow of pobjWFIObject for viewing, or null when it is null.
        /// </summary>
        private IObjectDictionary GetWorkflowForView(IObject pobjWFIObject)
        {
            if (pobjWFIObject == null)
            {
                return null;
            }

            try
            {
                String lstrRequest = string.Empty;
                // Objects that carry ISPFWorkflowItem use the Latest variant of the request. Any
                // other object uses the plain one.
                if (pobjWFIObject.Interfaces.Contains("ISPFWorkflowItem"))
                {
                    lstrRequest = "GetLatestWorkflowForView";
                }
                else
                {
                    lstrRequest = "GetWorkflowForView";
                }

                ServerRequest loRequest = _spfSessionData.CreateRequest(lstrRequest);
                loRequest.AddQueryElement(pobjWFIObject.GetObjectNode());
                return ServerRequestToDictionary(loRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        /// <summary>
        /// Edit counterpart of GetWorkflowForView, with the same choice between the Latest and
        /// plain request names.
        /// </summary>
        public IObjectDictionary GetWorkflowForEdit(IObject pobjWFIObject)
        {
            if (pobjWFIObject == null)
            {
                return null;
            }
            try
            {
                String lstrRequest = string.Empty;
                if (pobjWFIObject.Interfaces.Contains("ISPFWorkflowItem"))
                {
                    lstrRequest = "GetLatestWorkflowForEdit";
                }
                else
                {
                    lstrRequest = "GetWorkflowForEdit";
                }
                ServerRequest loRequest = _spfSessionData.CreateRequest(lstrRequest);
                loRequest.AddQueryElement(pobjWFIObject.GetObjectNode());
                return ServerRequestToDictionary(loRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Puts the workflow of the given object on hold, sending its node built by GetObjectsNode.
        /// </summary>
        private void PauseObjectWorkflow(IObject i_ObjectInWorkflow)
        {
            try
            {
                ServerRequest loWFServerRequest = _spfSessionData.CreateRequest("PutWorkflowOnHold");
                loWFServerRequest.AddQueryElement(i_ObjectInWorkflow.GetObjectsNode());
                ServerRequestExecute(loWFServerRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        /// <summary>
        /// Takes the workflow of the given object off hold, the reverse of PauseObjectWorkflow.
        /// </summary>
        private void ResumeObjectWorkflow(IObject i_ObjectInWorkflow)
        {
            try
            {
                XmlNode loNode = i_ObjectInWorkflow.GetObjectsNode();

                ServerRequest loWFServerRequest = _spfSessionData.CreateRequest("TakeWorkflowOffHold");
                loWFServerRequest.AddQueryElement(loNode);                
                ServerRequestExecute(loWFServerRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        private void DeleteWorkflow(IObject i_ObjectInWorkflow)
        {
            try
            {

                XmlNode loNode = i_ObjectInWorkflow.GetObjectsNode();

                ServerRequest loWFServerRequest = _spfSessionData.CreateRequest("DeleteWorkflow");
                // The delete request names the workflow only by the object's OBID.
                loWFServerRequest.AddQueryElement("OBID", i_ObjectInWorkflow.OBID);
                ServerRequestExecute(loWFServerRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        /// <summary>
        /// Gets the assigned workflow steps for the currently logged in user.
        /// </summary>
        /// <returns>List of Dictionary items containing the workflow step properties.</returns>
        private IObjectDictionary GetWorkflowStepsForLoginUser()
        {
            try
            {
                // Builds the request with the session's QueryBySelectedConfigsOnly setting and
                // passes the inbox configuration filtering flag as text.
                ServerRequest request = new ServerRequest(_spfSessionData, "GetWorkflowStepsForLoginUser", _spfSessionData.QueryBySelectedConfigsOnly);
                request.AddQueryElement("ConfigurationFilter", _spfSessionData.UserInboxConfigurationFiltering.ToString());
                request.AddQueryElement("StepStatus", "RS");
                request.AddQueryElement("ColumnSet", "InboxColumnSet");
                request.Execute();

                // The Objects element of the reply is turned into a container by the session
                // itself, not by ServerRequestToDictionary.
                return _spfSessionData.InstantiateContainer(request.Response.SelectSingleNode("/Reply/Objects"));
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        /// <summary>
        /// Writes a new target date, planned date and duration onto a workflow step and sends the
        /// step to the InternalLoader request.
        /// </summary>
        private void StepUpdateDates(IObject i_WorkflowStep, int i_NewDuration, DateTime i_NewTarget, DateTime i_NewPlanned)
        {
            // Steps lacking either workflow step interface, and null steps, are skipped without
            // any error.
            if (i_WorkflowStep != null && i_WorkflowStep.Interfaces.Contains("ISPFWorkflowStep") && i_WorkflowStep.Interfaces.Contains("ISPFObjectWorkflowStep"))
            {
                i_WorkflowStep.Interfaces["ISPFObjectWorkflowStep"].Properties["SPFStepTargetDate"].SetValue(SPFDate.CreateServer(i_NewTarget));
                i_WorkflowStep.Interfaces["ISPFObjectWorkflowStep"].Properties["SPFPlannedDate"].SetValue(SPFDate.CreateServer(i_NewPlanned));
                i_WorkflowStep.Interfaces["ISPFWorkflowStep"].Properties["SPFStepDuration"].SetValue(i_NewDuration);

                ServerRequest loRequest = _spfSessionData.CreateRequest("InternalLoader");
                XmlElement element = loRequest.Request.CreateElement("Container");
                // ImportNode copies the step node, with all its children because deep is true,
                // into the request document, since a node from another XmlDocument cannot be
                // appended directly. The copy is wrapped in a Container element.
                element.AppendChild(loRequest.Request.ImportNode(i_WorkflowStep.GetNode(), true));
                loRequest.AddQueryElement(element);
                ServerRequestExecute(loRequest);
            }
        }

        #region File services
        /// <summary>
        /// Returns the constant 300 * 1000 = 300000 that UploadFileToVault passes as its upload
        /// timeout.
        /// </summary>
        private static int GetFileServiceTimeout()
        {
            return 300 * 1000;
        }

        /// <summary>
        /// Create a SPF.Client.Schema.Collection.ContainerObjectDictionary object and tag file relative.
        /// </summary>
        private void Save(RENVATECFile renvatecFile, ContainerObjectDictionary spfContainer, IObject objRelatedModel, IObject objVault = null, RENVATECFileType fileType = RENVATECFileType.General)
        {
            // A null file, container or related model ends the save silently.
            if (renvatecFile == null || spfContainer == null || objRelatedModel == null)
            {
                return;
            }
            try
            {
                // A file with an empty FileName is skipped, so nothing is compressed or uploaded.
                if (!string.IsNullOrEmpty(renvatecFile.FileName))
                {
                    //File physical path on RENVATEC services.
                    string filePath = Path.Combine(renvatecFile.FilePathOnRENVATECServer, renvatecFile.FileName);
                    //if current file is the stored file, we dot need to compress it again.
                    if (fileType != RENVATECFileType.Report && fileType != RENVATECFileType.Inspect)
                    {
                        // Compresses in place: the same path is passed as source and destination,
                        // and the uncompressed file is removed afterwards.
                        CompressFile(filePath, filePath, true);
                    }

                    //upload files, this will create the object relationship.
                    UploadFile(spfContainer, objRelatedModel, filePath, fileType, objVault, renvatecFile.DownLoadPath);
                }

            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        /// <summary>
        /// Removes a file model and then its relationship to objProgram, found by the file's name.
        /// Null arguments end the call silently.
        /// </summary>
        private void Delete(RENVATECFile renvatecFile, ContainerObjectDictionary spfContainer, IObject objProgram)
        {
            if (renvatecFile == null || spfContainer == null || objProgram == null)
            {
                return;
            }
            try
            {
                // The model is deleted with the "Terminated" transition before the relationship is
                // removed.
                DeleteModel(renvatecFile, "Terminated");
                DeleteFileRelationship(spfContainer, objProgram, renvatecFile.FileName);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        /// <summary>
        /// Wraps each file attached to objRelatedModel, read from the Latest relation source, in a
        /// RENVATECFile.
        /// </summary>
        private List<RENVATECFile> GetRENVATECFiles(IObject objRelatedModel, RENVATECFileType fileType = RENVATECFileType.General)
        {
            if (objRelatedModel == null)
            {
                return null;
            }
            List<IObject> files = GetAttachedFileObjects(objRelatedModel, fileType, ExpandRelationSource.Latest);
            // No attached files gives null rather than an empty list, so callers must test for
            // null.
            if (files == null || files.Count == 0)
            {
                return null;
            }
            List<RENVATECFile> results = new List<RENVATECFile>();
            foreach (var file in files)
            {
                RENVATECFile renvatecFile = new RENVATECFile(file);
                // Every file is tagged with the related model's UID as its RENVATECProgramUID.
                renvatecFile.RENVATECProgramUID = objRelatedModel.UID;
                results.Add(renvatecFile);
            }
            return results;
        }

        /// <summary>
        /// Compress a file into zip format.
        /// Note: it will cause file be locked, make sure the file is no longer to be used before calling this function.
        /// </summary>
        private void CompressFile(string sourceFileName, string destFileName, bool isDeleteSourceFile = true)
        {
            // A null or empty name or a missing source file ends the call without doing anything.
            if (string.IsNullOrEmpty(sourceFileName) || !File.Exists(sourceFileName))
            {
                return;
            }
            //compress file will fail in some condition if we use the same name for source and destination.
            if (string.Equals(sourceFileName, destFileName))
            {
                // The source is renamed first so that source and destination differ. "a.dat"
                // becomes "a.datttoCom", is compressed into "a.dat", and the temporary file is
                // then deleted.
                string tmp = sourceFileName + "toCom";
                File.Move(sourceFileName, tmp);
                sourceFileName = tmp;
            }

            SPF.Utilities.FileUtilities.CompressFile(sourceFileName, destFileName);
            //note: it will cause file locked if compression failed.
            if (isDeleteSourceFile && File.Exists(sourceFileName))
            {
                // With isDeleteSourceFile false, the source is kept. When the two names matched,
                // that leaves the renamed file behind.
                File.Delete(sourceFileName);
            }
        }

        /// <summary>
        /// Uploads the local file of pobjISPFFile to the file service that serves pobjVault. The
        /// file's own session is used rather than `_spfSessionData`.
        /// </summary>
        private void UploadFileToVault(ISPFFile pobjISPFFile, IObject pobjVault)
        {
            // File Service URL
            XmlDocument loRequestNode = new XmlDocument();
            // The vault is identified to the server only by its OBID and DomainUID attributes on
            // an Object element.
            XmlElement loObject = loRequestNode.CreateElement("Object");
            loObject.SetAttribute("OBID", pobjVault.OBID);
            loObject.SetAttribute("DomainUID", pobjVault.DomainUID);
            // This will determine which location server needs to execute the web service call
            ServerRequest loFileServiceDetailsServerRequest = pobjISPFFile.IObject.SPFSession.CreateRequest("GetFileServiceDetailsForVault");
            loFileServiceDetailsServerRequest.AddQueryElement(loObject);

            loFileServiceDetailsServerRequest.Execute();
            // The reply is read without a failure check. A missing FileServiceDirectory,
            // FileServiceHTTPScheme or FileServiceHost node throws a NullReferenceException.
            String lstrFileVirtualDirectory = loFileServiceDetailsServerRequest.Response.SelectSingleNode("/Reply/FileServiceDirectory").InnerText;
            String lstrFileHTTPScheme = loFileServiceDetailsServerRequest.Response.SelectSingleNode("/Reply/FileServiceHTTPScheme").InnerText;
            String lstrFileHost = loFileServiceDetailsServerRequest.Response.SelectSingleNode("/Reply/FileServiceHost").InnerText;

            String lstrFileURL = lstrFileHTTPScheme + "://" + lstrFileHost + "/" + lstrFileVirtualDirectory + "/" + "Upload.aspx";

            int liTimeout = GetFileServiceTimeout();

            SPF.Utilities.FileUtilities.UploadFile(pobjISPFFile.IObject.SPFSession.SessionID, lstrFileURL, pobjISPFFile.LocalFile.FullName, liTimeout);
        }

        #endregion
        /// <summary>
        /// Get a list of RENVATECOptions from SPF server.
        /// </summary>
        /// <returns>return the last one in the SPF server or a default one if no one is set to SPF server.</returns>
        public RENVATECOptions GetRENVATECOptions()
        {
            // Builds the log message from the declaring type and method names. LogExit is written
            // on both the success and the failure path.
            var methodName = MethodInfo.GetCurrentMethod();
            string message = string.Format(Resources.RENVATECLoggerAPIBaseFormat, methodName?.ReflectedType?.FullName,
                                                                              MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(message);
                if (_renvatecOptionsRepository == null)
                {
                    _renvatecOptionsRepository = GetRENVATECOptionsList();
                }
                // When the server holds no options, a default is created, saved and cached, so
                // later calls find it.
                if (_renvatecOptionsRepository.Count == 0)
                {
                    RENVATECOptions options = CreateDefaultRENVATECOptions();
                    _renvatecOptionsRepository.Add(options);
                }

                logger.LogExit(message);
                // The list holds at least one entry here, so the last loaded or created options
                // are returned.
                return _renvatecOptionsRepository.LastOrDefault();
            }
            catch (Exception)
            {
                // The bare throw rethrows the caught exception after logging the exit.
                logger.LogExit(message);
                throw;
            }
        }


        /// <summary>
        /// Get a list of RENVATECOptions which stored in SPF server.
        /// </summary>
        private IList<RENVATECOptions> GetRENVATECOptionsList()
        {
            var methodName = MethodInfo.GetCurrentMethod();
            string message = string.Format(Resources.RENVATECLoggerAPIBaseFormat, methodName?.ReflectedType?.FullName,
                                                                              MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(message);

                // Server objects are read through FindRENVATECObjectsByInterface with
                // "IMMSOptions" and an empty second argument.
                List<RENVATECOptions> results = new List<RENVATECOptions>();
                // Every server object with the IMMSOptions interface becomes one RENVATECOptions entry.
                foreach (IObject o in FindRENVATECObjectsByInterface("IMMSOptions", ""))
                {
                    RENVATECOptions options = new RENVATECOptions(o);
                    results.Add(options);
                }

                logger.LogExit(message);
                return results;
            }
            catch (Exception)
            {
                logger.LogExit(message);
                throw;
            }
        }

        /// <summary>
        /// Creates new default options and saves them to the server before returning them.
        /// </summary>
        private RENVATECOptions CreateDefaultRENVATECOptions()
        {
            var methodName = MethodInfo.GetCurrentMethod();
            string message = string.Format(Resources.RENVATECLoggerAPIBaseFormat, methodName?.ReflectedType?.FullName,
                                                                              MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(message);
                RENVATECOptions options = new RENVATECOptions();
                // If the server object cannot be created, Save only logs and returns, and the
                // unsaved default is still returned and cached.
                Save(options);
                logger.LogExit(message);
                return options;
            }
            catch (Exception)
            {
                logger.LogExit(message);
                throw;
            }
        }

        /// <summary>
        /// Save a new RENVATECOption object to SPF server.
        /// </summary>
        /// <param name="renvatecOptions">new RENVATECOption to save.</param>
        private void Save(RENVATECOptions renvatecOptions)
        {

            var methodName = MethodInfo.GetCurrentMethod();
            string message = string.Format(Resources.RENVATECLoggerAPIBaseFormat, methodName?.ReflectedType?.FullName,
                                                                              MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(message);

                // Each save uses a fresh container bound to the session by reference.
                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);
                IObject objOptions = CreateNewObject(container, renvatecOptions);
                if (objOptions == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Could not create SPF container for options.");
                    logger.LogExit(message);
                    return;
                }

                // Model values are copied onto the new server object before the commit, so the
                // commit sends them.
                renvatecOptions.CopyTo(objOptions);

                // UpdateAfterSave runs only when CommitChanges returns an object. Otherwise the
                // model keeps its pre-save state.
                IObject objCommitted = CommitChanges(container, GetClassName(renvatecOptions));
                if (objCommitted != null)
                {
                    renvatecOptions.UpdateAfterSave(objCommitted);
                }

                logger.LogExit(message);
            }
            catch (Exception)
            {
                logger.LogExit(message);
                throw;
            }

        }

        /// <summary>
        /// Saves RENVATECOptions object to SPF Server.
        /// </summary>
        /// <param name="renvatecOptions"></param>
        public void Update(RENVATECOptions renvatecOptions)
        {
            // Writes changed option values onto the existing server object and replaces the cached
            // options with renvatecOptions.
            var methodName = MethodInfo.GetCurrentMethod();
            string message = string.Format(Resources.RENVATECLoggerAPIBaseFormat, methodName?.ReflectedType?.FullName,
                                                                              MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(message);
                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);

                // A model with no matching server object logs and returns without committing or
                // touching the cache.
                IObject objOptions = GetObjectByModelUID(renvatecOptions, true);
                if (objOptions == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Could not create SPF container for options.");
                    logger.LogExit(message);
                    return;
                }


                UpdateProperties(container, renvatecOptions, objOptions);
                // After a successful commit the cache holds only the updated options, so
                // GetRENVATECOptions returns them.
                container.Commit();
                // Relies on GetRENVATECOptions having loaded the cache first. With a null cache
                // these calls throw after the commit has already gone through.
                _renvatecOptionsRepository.Clear();
                _renvatecOptionsRepository.Add(renvatecOptions);
                logger.LogExit(message);
            }
            catch (Exception)
            {
                logger.LogExit(message);
                throw;
            }
        }

        #region RENVATEC Prob methods

        /// <summary>
        /// Return a list items available in SPF server.
        /// </summary>
        public IList<RENVATECProb> RENVATECProbRepository
        {
            get
            {
                // Loaded once on first read. Save(RENVATECProb) does not add to this list, so
                // newly saved probs appear only in a fresh list.
                if (_renvatecProbRepository == null)
                {
                    _renvatecProbRepository = GetRENVATECProbs();
                }

                return _renvatecProbRepository;
            }
        }


        /// <summary>
        /// Get all RENVATECProbs objects available from SPF server.
        /// </summary>
        private IList<RENVATECProb> GetRENVATECProbs()
        {
            // The list is created before the try, so a failure after some objects were read leaves
            // those probs in place.
            List<RENVATECProb> probs = new List<RENVATECProb>();
            try
            {
                // A blank RENVATECProb is passed only to choose which interface to search for.
                foreach (IObject o in FindRENVATECObjectsByInterface(new RENVATECProb()))
                {
                    //Create RENVATECProb object.
                    RENVATECProb prob = new RENVATECProb(o);
                    probs.Add(prob);
                }
            }
            catch (Exception e)
            {
                // When ThrowException returns normally, the partly filled list is returned.
                ThrowException(e);
            }

            return probs;
        }

        /// <summary>
        /// Save a new RENVATECProb object to SPF server.
        /// </summary>
        /// <param name="renvatecProb">new RENVATECProb to save.</param>
        public void Save(RENVATECProb renvatecProb)
        {
            // Same create, copy and commit sequence as the options save, without logging. Errors
            // go to ThrowException.
            try
            {
                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);
                IObject objProb = CreateNewObject(container, renvatecProb);
                if (objProb == null)
                {
                    return;
                }

                // Values must be copied before the commit so the new server object carries them.
                renvatecProb.CopyTo(objProb);
                IObject objCommitted = CommitChanges(container, GetClassName(renvatecProb));
                if (objCommitted != null)
                {
                    // Refreshes the model from the committed object only when the commit returned
                    // one.
                    renvatecProb.UpdateAfterSave(objCommitted);
                }
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }
        #endregion
        #endregion
    }
}
