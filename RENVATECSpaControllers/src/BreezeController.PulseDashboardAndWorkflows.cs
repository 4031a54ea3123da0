/*
 * Provides the HTTP GET endpoints of the Breeze Web API controller for the sensor-hub (pulse)
 * dashboard, event reporting and workflow tasks. Each endpoint hands its work to service fields
 * such as servicePulse, servicePulseBroker, serviceDataServer, serviceSPF and
 * _renvatecDataService. Each action builds a method label by reflection, logs entry, parses any
 * JSON query-string arguments with Json.NET or JsonHelper, and calls one or two services. It logs
 * exit on both the success path and the failure path. Failures come back in four styles that
 * callers rely on: most pulse reads return null, workflow reads rethrow, workflow commands return
 * a BreezeQueryResult with IsSuccess false and the exception message, and SetDefaultHub throws a
 * new exception with a localized message. GetPulseFactoryData can replace the current factory kept
 * by serviceSPF, and later calls that ask for no reload then read that factory.
 */
#region RENVATEC using statements

using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Web;
using System.Web.Http;
using Breeze.WebApi;
using RENVATEC.Data;
using RENVATEC.Data.Interfaces;
using RENVATEC.Data.Models;
using RENVATEC.Service;
using RENVATEC.Service.Interfaces;
using RENVATEC.Spa.Helper;
using RENVATEC.Utility;
using RENVATEC.Unity.Attributes;
using RENVATECStrings.Properties;
using Newtonsoft.Json;

#endregion

namespace RENVATEC.Spa.Controllers
{
    public partial class BreezeController : ApiController
    {
        /// <summary>
        /// Reads five interval and server-name settings as raw strings and passes them unchanged to
        /// servicePulse.GetPulseConfig, which builds the PulseConfig. No parsing happens here, so a
        /// missing or non-numeric setting is dealt with inside that service. Any exception is
        /// logged and the client receives null rather than an error response.
        /// </summary>
        [HttpGet]
        public PulseConfig GetECServiceConfig()
        {
            // Builds the label used by the enter and exit log entries from the declaring type's
            // full name and the method name. The ?? guard keeps string.Format from getting null
            // when ReflectedType is unavailable. The same line opens every action below.
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                // Setting names must match the keys in the application configuration exactly; the
                // values stay strings until the service reads them.
                string strPulseProcessingIntervalInSeconds = AppSettings.GetAppSetting("PulseProcessingIntervalInSeconds");
                string strRENVATECWebProcessingIntervalInSeconds = AppSettings.GetAppSetting("RENVATECWebProcessingIntervalInSeconds");
                string strDataServerProcessingIntervalInSeconds = AppSettings.GetAppSetting("DataServerProcessingIntervalInSeconds");
                string strDataServerName = AppSettings.GetAppSetting("DataServerName");
                string strDataServerSiteName = AppSettings.GetAppSetting("DataServerSiteName");

                var _pulseConfig = servicePulse.GetPulseConfig(strPulseProcessingIntervalInSeconds,
                                                                 strRENVATECWebProcessingIntervalInSeconds,
                                                                 strDataServerProcessingIntervalInSeconds,
                                                                 strDataServerName, strDataServerSiteName);

                logger.LogBreezeAPIExit(strCurMethodName);

                return _pulseConfig;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                // Exit is logged on the failure path too, so every enter entry in the log has a
                // matching exit entry.
                logger.LogBreezeAPIExit(strCurMethodName);
                return null;
            }
        }

        /// <summary>
        /// Lists the hubs the broker reports and marks each one as assigned when its UID appears in
        /// the data server's assigned list. It also replaces each hub's sensor collection with what
        /// the broker's GetSensorStates returns for it.
        /// </summary>
        [HttpGet]
        public IList<PulseHub> GetAvailablePulseHubs()
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                IList<PulseHub> _availablePulseHubs = servicePulseBroker.GetAvailablePulseHubs();
                IList<string> _assignedHubs = serviceDataServer.GetAssignedHubs();

                // Example: an assigned list ["A", "C"] with hubs A and B gives A.IsAssigned true
                // and B.IsAssigned false. The match uses string ==, so it is ordinal and
                // case-sensitive.
                foreach (var pulseHub in _availablePulseHubs)
                {
                    // When the data server returns null, IsAssigned is left at whatever value the
                    // broker gave it instead of being forced to false.
                    if (_assignedHubs != null)
                        pulseHub.IsAssigned = _assignedHubs.ToList().Exists(uid => uid == pulseHub.UID);
                    // The returned list replaces the hub's own PulseSensors reference, so the
                    // client sees whatever GetSensorStates produced for that input.
                    pulseHub.PulseSensors = servicePulseBroker.GetSensorStates(pulseHub.PulseSensors);
                }

                logger.LogBreezeAPIExit(strCurMethodName);

                return _availablePulseHubs;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(strCurMethodName);
                return null;
            }
        }

        /// <summary>
        /// Same pattern as GetECServiceConfig: two refresh settings go unparsed to servicePulse,
        /// which turns them into the dashboard config.
        /// </summary>
        [HttpGet]
        public PulseDashboardConfig GetPulseDashboardConfig()
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                string strPulseDashboardRefreshEnabled = AppSettings.GetAppSetting("PulseDashboardRefreshEnabled");
                string strPulseDashboardRefreshIntervalInSeconds = AppSettings.GetAppSetting("PulseDashboardRefreshIntervalInSeconds");

                var result = servicePulse.GetPulseDashboardConfig(strPulseDashboardRefreshEnabled, strPulseDashboardRefreshIntervalInSeconds);

                logger.LogBreezeAPIExit(strCurMethodName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(strCurMethodName);
                return null;
            }
        }

        [HttpGet]
        public IList<RENVATECStatus> GetPulseBrokerStatusMessages()
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                // Sorts the broker's status messages newest first by Time, then materializes them
                // into a list before logging exit.
                var result = servicePulseBroker.GetPulseBrokerStatusMessages().OrderByDescending(m => m.Time).ToList();

                logger.LogBreezeAPIExit(strCurMethodName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(strCurMethodName);
                return null;
            }
        }

        /// <summary>
        /// hubsJson is a JSON array of hub UID strings from the query string, and the fixed 25 is
        /// the event count handed to the data server. Malformed JSON makes DeserializeObject throw,
        /// which ends in the catch with a null reply.
        /// </summary>
        [HttpGet]
        public IQueryable<PulseEvent> GetPulseEvents(string hubsJson)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                List<string> hubIds = JsonConvert.DeserializeObject<List<string>>(hubsJson);

                IList<PulseEvent> result = serviceDataServer.GetLatestHubEventsForWeb(hubIds, 25);

                logger.LogBreezeAPIExit(strCurMethodName);

                // Wrapped with AsQueryable to match the IQueryable return type; any further
                // filtering then runs in memory over the list already fetched.
                return result.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(strCurMethodName);
                return null;
            }
        }

        /// <summary>
        /// Takes no input: the hub UID requested is a literal written into the code, so every
        /// caller gets the settings of that same hub.
        /// </summary>
        [HttpGet]
        public PulseHub GetDefaultHub()
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                PulseHub pulsehub = serviceDataServer.GetHubSettings("A244C5F9-B80B-4230-AA3A-BC97EBAB4837");

                logger.LogBreezeAPIExit(strCurMethodName);

                return pulsehub;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(strCurMethodName);
                return null;
            }
        }

        /// <summary>
        /// Only the first element of the posted hub array is saved, and later elements are ignored.
        /// An empty array makes the index throw and ends in the catch.
        /// </summary>
        [HttpGet]
        public bool SetDefaultHub(string hubsJson)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                var pulsehub = JsonHelper.ToObject<List<PulseHub>>(hubsJson);

                bool result = serviceDataServer.SetDefaultHub(pulsehub[0]);

                logger.LogBreezeAPIExit(strCurMethodName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(strCurMethodName);

                // The current language is set from the session's UICulture value before
                // Resources.Pulse_SaveException is read, so the message is looked up after that
                // change. Unlike the other pulse actions, this failure is raised to the client
                // rather than turned into null.
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                throw new Exception(Resources.Pulse_SaveException);
            }
        }

        /// <summary>
        /// Builds a client view of a factory: a PulseFactory with one PulseMachine per machine in
        /// the factory data. A machine is flagged and filled with hub data when the data server has
        /// a matching machine hub entry for it.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public PulseFactory GetPulseFactoryData(string factoryUID, bool reloadFactory)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                // use the current factory unless a reload is requested
                RENVATECFactory factoryData = serviceSPF.GetCurrentFactory();
                // With reloadFactory true, the factory is refreshed by factoryUID and stored back
                // as the current factory, so later calls passing false read the refreshed copy.
                // With false, factoryUID is not used at all. If no current factory is set and no
                // reload is asked for, reading UID from null throws and the catch returns null.
                if (reloadFactory)
                {
                    factoryData = _renvatecDataService.RefreshFactoryData(factoryUID, false);
                    serviceSPF.SetCurrentFactory(factoryData);
                }

                // UID and name are copied first. Hub data for all machines is then fetched in a
                // single call before the loop, rather than once per machine.
                var pulseFactory = new PulseFactory
                {
                    UID = factoryData.UID,
                    Name = factoryData.Name
                };

                // pulse machine hubs
                IList<PulseMachine> machineHubs = serviceDataServer.GetMachineHubs(factoryData.RENVATECMachines);

                // machines
                foreach (RENVATECMachine machine in factoryData.RENVATECMachines)
                {
                    // Copies the machine's display fields; HasPulseData and PulseHubs stay at
                    // their defaults unless a hub match is found below.
                    var pulseMachine = new PulseMachine
                    {
                        UID = machine.UID,
                        Name = machine.Name,
                        RENVATECMachineType = machine.RENVATECMachineType,
                        RENVATECMachineStandardTime = machine.RENVATECMachineStandardTime,
                        RENVATECMachinePictureFile = machine.RENVATECMachinePictureFile,
                        RENVATECFilePictureURL = machine.RENVATECFilePictureURL,
                        RENVATECFilePictureSmallURL = machine.RENVATECFilePictureSmallURL,
                        RENVATECFactoryUID = factoryData.UID
                    };

                    // match up machine and machinehub
                    PulseMachine machineHub = machineHubs.FirstOrDefault(x => x.UID == machine.UID);
                    // Machines are matched to hub entries by UID with FirstOrDefault, so if two
                    // entries share a UID only the first is used. Example: machines M1 and M2 with
                    // hub data only for M2 leave M1 unflagged and give M2 HasPulseData true with
                    // M2's hubs.
                    if (machineHub != null)
                    {
                        pulseMachine.HasPulseData = true;
                        pulseMachine.PulseHubs = machineHub.PulseHubs;
                    }

                    // Machines keep the order of factoryData.RENVATECMachines.
                    pulseFactory.PulseMachines.Add(pulseMachine);
                }

                logger.LogBreezeAPIExit(strCurMethodName);

                return pulseFactory;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(strCurMethodName);
                return null;
            }
        }

        /// <summary>
        /// Turns the client's report filter into a service query. hubsJson is a JSON array of
        /// PulseReportingMachineHub objects and eventsJson an array of event category names.
        /// selectedEventsOption picks a date-range query or a latest-N query.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public IList<PulseEventReport> GetPulseEventReportData(string hubsJson, string eventsJson,
               string startDate, string endDate, string numberOfEvents, string selectedEventsOption)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                List<PulseReportingMachineHub> hubIds = JsonConvert.DeserializeObject<List<PulseReportingMachineHub>>(hubsJson);
                List<string> eventIds = JsonConvert.DeserializeObject<List<string>>(eventsJson);

                var eventIdList = new List<int>();
                var pulseEventTypeIds = new PulseEventTypeIds();
                // Each category name expands to its list of numeric event type ids from
                // PulseEventTypeIds. Names not in the switch add nothing, a name sent twice adds
                // its ids twice, and an empty array passes an empty id list on. Example:
                // ["crashEvent", "pcdmisEvent"] yields the crash ids followed by the PCDMIS event
                // ids and the PCDMIS controller ids.
                foreach (string eventId in eventIds)
                {
                    switch (eventId)
                    {
                        case "temperatureEvent":
                            eventIdList.AddRange(pulseEventTypeIds.TemperatureEventIdList);
                            break;
                        case "humidityEvent":
                            eventIdList.AddRange(pulseEventTypeIds.HumidityEventIdList);
                            break;
                        case "crashEvent":
                            eventIdList.AddRange(pulseEventTypeIds.CrashEventIdList);
                            break;
                        case "vibrationEvent":
                            eventIdList.AddRange(pulseEventTypeIds.VibrationEventIdList);
                            break;
                        case "pressureEvent":
                            eventIdList.AddRange(pulseEventTypeIds.PressureEventIdList);
                            break;
                        case "lightEvent":
                            eventIdList.AddRange(pulseEventTypeIds.LightEventIdList);
                            break;
                        case "pcdmisEvent":
                            eventIdList.AddRange(pulseEventTypeIds.PCDMISEventIdList);
                            eventIdList.AddRange(pulseEventTypeIds.PCDMISControllerEventList);
                            break;
                    }
                }

                IList<PulseEventReport> result;
                // Only the exact, case-sensitive value "byDate" selects the date range. Any other
                // value, including null, takes the count branch.
                if (selectedEventsOption == "byDate")
                {
                    result = serviceDataServer.GetHubEventsByDate(hubIds, eventIdList, GetDateTime(startDate), GetDateTime(endDate));
                }
                else
                {
                    // Convert.ToInt32 returns 0 for a null numberOfEvents and throws for
                    // non-numeric text, which ends in the catch with a null reply. startDate and
                    // endDate are unused on this path.
                    result = serviceDataServer.GetLatestHubEventsForReporting(hubIds, eventIdList, Convert.ToInt32(numberOfEvents));
                }

                logger.LogBreezeAPIExit(strCurMethodName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(strCurMethodName);
                return null;
            }
        }

        /// <summary>
        /// Returns the last-update data of each hub whose UID is in the JSON array. It uses the
        /// same null-on-failure pattern as the other pulse reads.
        /// </summary>
        public IList<PulseHub> GetHubDataTimeStamp(string hubsJson)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                List<string> hubIds = JsonConvert.DeserializeObject<List<string>>(hubsJson);

                IList<PulseHub> result = serviceDataServer.GetHubLastUpdateData(hubIds);

                logger.LogBreezeAPIExit(strCurMethodName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(strCurMethodName);
                return null;
            }
        }

        /// <summary>
        /// The body only logs and returns true, so a true reply means the request got past the
        /// session filter attribute into the action. False comes back only if logging itself
        /// throws.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public bool GetSessionState()
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                logger.LogBreezeAPIExit(strCurMethodName);

                return true;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(strCurMethodName);
                return false;
            }
        }

        /// <summary>
        /// Workflow reads from here on rethrow with a bare throw, keeping the original stack trace,
        /// so the failure reaches the client as an error instead of null. A null list from the
        /// service is passed through as null instead of being wrapped.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public IQueryable<RENVATECWorkflow> GetWorkflows()
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                var result = _renvatecDataService.GetWorkflows();

                logger.LogBreezeAPIExit(strCurMethodName);

                return result == null ? null : result.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                throw;
            }
        }

        /// <summary>
        /// isCompletedWorkflow and isAllowEdit default to false when the query string omits them,
        /// and go straight to the data service.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public IQueryable<RENVATECWorkflowStep> GetWorkflowSteps(string workflowUid, bool isCompletedWorkflow = false, bool isAllowEdit = false)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                var result = _renvatecDataService.GetWorkflowSteps(workflowUid, isCompletedWorkflow, isAllowEdit);

                logger.LogBreezeAPIExit(strCurMethodName);

                return result == null ? null : result.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                throw;
            }
        }

        /// <summary>
        /// Commands return a BreezeQueryResult created before the try so the catch can fill it.
        /// IsSuccess is set true only after the service call returns; on failure the exception
        /// message is copied into Message for the client.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public BreezeQueryResult DeleteWorkflow(string workflowUid, string workflowObjectUid)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                _renvatecDataService.DeleteWorkflow(workflowUid, workflowObjectUid);
                result.IsSuccess = true;

                logger.LogBreezeAPIExit(strCurMethodName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                result.IsSuccess = false;
                result.Message = ex.Message;
                return result;
            }
        }

        [SessionActionFilterAttribute]
        [HttpGet]
        public BreezeQueryResult PauseResumeWorkflow(string workflowUid, string workflowObjectUid, int workflowStatus)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                // The int is cast to WorkflowStatus with no range check; a C# enum cast accepts
                // any int, so an undefined value reaches the data service as is.
                _renvatecDataService.PauseResumeWorkflow(workflowUid, workflowObjectUid, (WorkflowStatus)workflowStatus);
                result.IsSuccess = true;

                logger.LogBreezeAPIExit(strCurMethodName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                result.IsSuccess = false;
                result.Message = ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Takes no arguments; which steps belong to the caller is decided inside the data service.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public IQueryable<RENVATECWorkflowStep> GetMyWorkflowSteps()
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                var result = _renvatecDataService.GetMyWorkflowSteps();

                logger.LogBreezeAPIExit(strCurMethodName);

                return result == null ? null : result.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                throw;
            }
        }

        /// <summary>
        /// Unlike the neighbouring workflow reads, this action returns null on failure instead of
        /// rethrowing. AsQueryable has no null check before it, so a null list from the service
        /// makes it throw, which also ends in that catch and a null reply.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public IQueryable<RENVATECWorkflowStepAction> GetActionsForMyTask(string workflowStepUid)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                IList<RENVATECWorkflowStepAction> result = _renvatecDataService.GetActionsForMyTask(workflowStepUid);

                logger.LogBreezeAPIExit(strCurMethodName);

                return result.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);

                return null;
            }
        }

        /// <summary>
        /// Forwards the step UID, the action type as a plain int and the message meant for the next
        /// step, and reports the outcome through BreezeQueryResult.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public BreezeQueryResult PerformWorkflowStep(string workflowStepUid, int workflowStepActionType, string pstrMsgToNextStep)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                _renvatecDataService.PerformWorkflowStep(workflowStepUid, workflowStepActionType, "", pstrMsgToNextStep);
                result.IsSuccess = true;

                logger.LogBreezeAPIExit(strCurMethodName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                result.IsSuccess = false;
                result.Message = ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Builds the reassignment target list from whichever of userUID and roleUID are non-empty,
        /// user first. Example: userUID "u1" with roleUID "" gives ["u1"], while both empty give an
        /// empty list that is still passed to the service.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public BreezeQueryResult ReassignWorkflowStep(string workflowStepUid, string userUID, string roleUID)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                IList<string> reAssignedUserUIDList = new List<string>();
                if (!string.IsNullOrEmpty(userUID))
                    reAssignedUserUIDList.Add(userUID);
                if (!string.IsNullOrEmpty(roleUID))
                    reAssignedUserUIDList.Add(roleUID);

                _renvatecDataService.ReassignWorkflowStep(workflowStepUid, reAssignedUserUIDList);
                result.IsSuccess = true;

                logger.LogBreezeAPIExit(strCurMethodName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                result.IsSuccess = false;
                result.Message = ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Both JSON arguments are deserialized before the service call. A malformed
        /// workflowStepJson therefore stops this action before UpdateWorkflow runs and comes back
        /// as IsSuccess false.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public BreezeQueryResult UpdateWorkflow(string workflowJson, string workflowStepJson)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                var workflow = JsonHelper.ToObject<RENVATECWorkflow>(workflowJson);
                var workflowStep = JsonHelper.ToObject<RENVATECWorkflowStep>(workflowStepJson);

                _renvatecDataService.UpdateWorkflow(workflow, workflowStep);
                result.IsSuccess = true;

                logger.LogBreezeAPIExit(strCurMethodName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                result.IsSuccess = false;
                result.Message = ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Returns the data service's answer for the given object UID as is; failures rethrow like
        /// the other workflow reads.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public bool GetObjWorkflowIsActive(string objUid)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                var result = _renvatecDataService.GetObjWorkflowIsActive(objUid);

                logger.LogBreezeAPIExit(strCurMethodName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                throw;
            }
        }

        /// <summary>
        /// result?.AsQueryable() has the same effect as the explicit null check in GetWorkflows:
        /// null stays null.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public IQueryable<RENVATECWorkflow> GetObjWorkflowTemplates(string objUid)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                var result = _renvatecDataService.GetObjWorkflowTemplates(objUid);

                logger.LogBreezeAPIExit(strCurMethodName);

                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                throw;
            }
        }

        /// <summary>
        /// objInterface is passed through unchanged; null results pass through and exceptions
        /// rethrow, as in GetObjWorkflowTemplates.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public IQueryable<RENVATECWorkflow> GetWorkflowTemplatesForInterface(string objInterface)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                var result = _renvatecDataService.GetWorkflowTemplatesForInterface(objInterface);

                logger.LogBreezeAPIExit(strCurMethodName);

                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                throw;
            }
        }

        /// <summary>
        /// Same shape as GetObjWorkflowTemplates, returning the object's active workflow steps:
        /// null passes through and exceptions rethrow.
        /// </summary>
        [SessionActionFilterAttribute]
        [HttpGet]
        public IQueryable<RENVATECWorkflowStep> GetActiveWorkflowSteps(string objUid)
        {
            string strCurMethodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(strCurMethodName);

                var result = _renvatecDataService.GetActiveWorkflowSteps(objUid);

                logger.LogBreezeAPIExit(strCurMethodName);

                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogBreezeAPIExit(strCurMethodName);
                throw;
            }
        }
    }
}
