/*
 * Serves HTTP GET endpoints for QDAS charts and colour-map criteria, product lists, VOD frame
 * metadata and binary downloads, and Pulse machine and sensor monitoring, mostly by handing each
 * request to the class's service fields (serviceQDAS, serviceSPF, serviceDataServer,
 * servicePulseBroker, servicePulse, _renvatecDataService). Every action builds a log tag by
 * reflection and brackets its work with enter and exit log calls. Failures are handled per action:
 * some rethrow, some return null, false or "false", and others return a BreezeQueryResult with
 * IsSuccess false and the error text. For Pulse, InitializePulseServices warms the products cache,
 * then configures and connects the data server and the pulse broker from app settings;
 * GetPulseMachines then merges the current factory's machines with data-server hubs and broker
 * sensor states. Private helpers parse date strings and zone offsets, filter reports by keywords
 * and resolve the current user from the session or the data service.
 */
using Breeze.WebApi;
using System.Collections.Generic;
using System.Linq;
using System.Web.Http;
using RENVATEC.Unity.Attributes;
using RENVATEC.Unity.Services;
using RENVATEC.Service.Interfaces;
using RENVATEC.Service.Services;
using System;
using RENVATECStrings.Properties;
using RENVATEC.Data;
using RENVATEC.Data.Models;
using System.Reflection;
using System.Data.SqlClient;
using System.Data;
using System.ServiceModel;
using System.Web;
using System.Text;
using System.Globalization;
using RENVATEC.Data.Models.Adapter;
using RENVATEC.Converter;
using RENVATEC.Spa.Models;
using RENVATEC.Spa.Helper;
using RENVATEC.Data.Interfaces;
using RENVATEC.Data.Models.Remote;
using SPF.Client;
using RENVATEC.Service.DM.Service;

namespace RENVATEC.Spa.Controllers
{
    public partial class BreezeController : ApiController
    {
        // QDAS - Chart related actions
        #region QDAS
        #region Chart
        [System.Web.Http.HttpGet]
        public IQueryable<QDASChartType> GetChartTypes()
        {
            // The tag combines the declaring type's full name (or an empty string when
            // ReflectedType is null) with the method name through the resource format string;
            // every method here builds its tag this way, so enter and exit lines can be paired in
            // the log.
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);

                List<QDASChartType> result = serviceQDAS.GetChartTypes();

                logger.LogBreezeAPIExit(logMessage);
                // A null list from the QDAS service is returned as null rather than as an empty
                // queryable.
                return result == null ? null : result.AsQueryable();

            }
            catch (Exception ex)
            {
                // Only the exception message is logged; the bare throw rethrows the original
                // exception with its stack trace intact, so the caller receives the real error.
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                throw;
            }
        }

        /// <summary>
        /// Exceptions never leave this action, so the client must check IsSuccess: on success
        /// Message holds the chart returned by serviceQDAS, and on failure it holds the exception
        /// text.
        /// </summary>
        [System.Web.Http.HttpGet]
        [SessionActionFilter()]
        public BreezeQueryResult getQDASChart([FromUri] QDASChartRequest chartRequest)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            BreezeQueryResult result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(logMessage);

                // Initialize cache:
                serviceSPF.InitializeProductsCache(_renvatecDataService.GetSPFSession());

                // Success is judged only by whether the chart result is non-null, so an empty
                // string still counts as success.
                result.Message = serviceQDAS.GetChart(chartRequest);
                result.IsSuccess = result.Message != null;

                logger.LogBreezeAPIExit(logMessage);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                // The action returns normally here, so the HTTP call itself succeeds and the
                // failure shows up only in the result object.
                result.IsSuccess = false;
                result.Message = ex.Message;
                logger.LogBreezeAPIExit(logMessage);
                return result;
            }
        }

        [System.Web.Http.HttpGet]
        public ColorMapCriteria GetColorMapCriteria([FromUri] string colorMapId)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);

                ColorMapCriteria result = serviceSPF.GetColorMapCriteria(colorMapId);

                logger.LogBreezeAPIExit(logMessage);

                // A null criteria object from the SPF service reaches the client as null, with
                // nothing to mark it as a failure.
                return result == null ? null : result;

            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                throw;
            }
        }

        /// <summary>
        /// Binds the criteria object from the query string and returns whatever string the SPF
        /// service produces; any exception becomes the literal text "false", so callers must
        /// compare strings rather than catch errors.
        /// </summary>
        [System.Web.Http.HttpGet]
        [SessionActionFilter]
        public string SetColorMapCriteria([FromUri] ColorMapCriteria colorMapCriteria)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);

                var result = serviceSPF.SetColorMapCriteria(colorMapCriteria);

                logger.LogBreezeAPIExit(logMessage);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                return "false";
            }
        }

        #endregion

        #region Data

        /// <summary>
        /// Parameterless overload of GetProductsData; exceptions are logged and swallowed, so a
        /// null reply can mean either no products or a failure.
        /// </summary>
        [System.Web.Http.HttpGet]
        [SessionActionFilter()]
        public IQueryable<RENVATECPart> GetProductsData()
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);

                var result = _renvatecDataService.GetProducts();
                logger.LogBreezeAPIExit(logMessage);
                return result == null ? null : result.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                return null;
            }
        }

        /// <summary>
        /// Overload taking productId, which is passed unchanged to the data service; as with the
        /// parameterless overload, a failure yields null rather than an error.
        /// </summary>
        [System.Web.Http.HttpGet]
        [SessionActionFilter()]
        public IQueryable<RENVATECPart> GetProductsData(string productId)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);

                var result = _renvatecDataService.GetProducts(productId);
                logger.LogBreezeAPIExit(logMessage);
                return result == null ? null : result.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                return null;
            }
        }
        #endregion

        /// <summary>
        /// Parses with the current culture (null provider), and AdjustToUniversal converts any
        /// offset in the string to UTC. Input that cannot be parsed, including null or "abc",
        /// yields the current UTC time, so this method does not throw on bad text.
        /// </summary>
        private DateTime GetDateTime(string strDate)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);

                DateTime myDate = DateTime.UtcNow;
                // TryParse overwrites myDate with its default value when it fails, which is why
                // the fallback to UtcNow must be assigned again here.
                if (!DateTime.TryParse(strDate, null, DateTimeStyles.AdjustToUniversal, out myDate))
                    myDate = DateTime.UtcNow;
                logger.LogBreezeAPIExit(logMessage);
                return myDate;
            }
            catch (Exception)
            {
                logger.LogBreezeAPIExit(logMessage);
                throw;
            }
        }

        /// <summary>
        /// Reads the hour part of a trailing offset in the form "+HH:MM": it takes three characters
        /// starting six from the end, so a string ending "+05:30" gives "+05" and returns 5, and
        /// one ending "-08:00" returns -8. The minutes are dropped, text that cannot be parsed
        /// gives 0, and a string shorter than six characters makes Substring throw, which is
        /// rethrown.
        /// </summary>
        private int GetTimeZone(string strDate)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);
                string strRem = strDate.Substring(strDate.Length - 6, 3);
                int retZone = 0;
                int.TryParse(strRem, out retZone);
                logger.LogBreezeAPIExit(logMessage);
                return retZone;
            }
            catch (Exception)
            {
                logger.LogBreezeAPIExit(logMessage);
                throw;
            }
        }

        /// <summary>
        /// Keeps the reports whose RENVATECReportReportFile contains every space-separated word,
        /// ignoring case: "pump lot" keeps "Pump_Lot7.pdf" but not "pump.pdf". An empty keyword or
        /// an empty or null list returns the input list itself, not a copy.
        /// </summary>
        private IList<RENVATECReport> GetReportsByKeyword(IList<RENVATECReport> reports, string keyword)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);
                IList<RENVATECReport> retReports = new List<RENVATECReport>();
                if (string.IsNullOrEmpty(keyword) || reports == null || reports.Count == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] Keyword or reports is null.");
                    logger.LogBreezeAPIExit(logMessage);
                    return reports;
                }

                // Splitting on single spaces turns doubled spaces into empty words; IndexOf of an
                // empty string returns 0, so those words match every report.
                string[] words = keyword.Split(' ');
                reports.ForEach(p =>
                {
                    var isContainKeyword = true;
                    // The words are combined with AND: once one word is missing the flag stays
                    // false. A report with a null file name makes IndexOf throw, and the exception
                    // is rethrown by the catch below.
                    words.ForEach(r => { isContainKeyword = isContainKeyword && (p.RENVATECReportReportFile.IndexOf(r, StringComparison.OrdinalIgnoreCase) >= 0); });

                    if (isContainKeyword)
                        retReports.Add(p);
                });

                logger.LogBreezeAPIExit(logMessage);
                return retReports;

            }
            catch (Exception)
            {
                logger.LogBreezeAPIExit(logMessage);
                throw;
            }
        }

        private RENVATECUser GetSessionCurrentUser()
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);
                RENVATECUser result = null;
                // The as-cast yields null when the "SmartQualitySession" entry is missing or of
                // another type, and in that case the method returns no user.
                var s = HttpContext.Current.Session["SmartQualitySession"] as SessionObject;
                if (s != null)
                {
                    result = s.SPFuser;
                }
                logger.LogBreezeAPIExit(logMessage);
                return result;
            }
            catch (Exception)
            {
                logger.LogBreezeAPIExit(logMessage);
                throw;
            }
        }

        private RENVATECUser GetCurrentUser()
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);
                // The user stored in the session is preferred; the data service is asked only when
                // the session holds none.
                RENVATECUser result = GetSessionCurrentUser();
                if (result == null)
                {
                    result = _renvatecDataService.GetCurrentUser();
                }
                logger.LogBreezeAPIExit(logMessage);
                return result;
            }
            catch (Exception)
            {
                logger.LogBreezeAPIExit(logMessage);
                throw;
            }
        }

        private string GetCurrentUserName()
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);
                RENVATECUser result = GetCurrentUser();
                logger.LogBreezeAPIExit(logMessage);
                // When no user can be found, callers get an empty login name instead of null.
                return result == null ? string.Empty : result.SPFLoginName;
            }
            catch (Exception)
            {
                logger.LogBreezeAPIExit(logMessage);
                throw;
            }
        }

        #endregion

        #region VOD
        /// <summary>
        /// Any exception is logged and reported as false, so to the client a failed lookup looks
        /// the same as having no frames.
        /// </summary>
        [System.Web.Http.HttpGet]
        public Boolean VODFramesExist([FromUri] UXVODCriteria uxVODCriteria)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);
                var result = serviceDataServer.VODFramesExist(uxVODCriteria);
                logger.LogBreezeAPIExit(logMessage);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                return false;
            }
        }

        [System.Web.Http.HttpGet]
        [SessionActionFilter()]
        public BreezeQueryResult getVODFrameMetaData([FromUri] UXVODCriteria criteria)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            BreezeQueryResult result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(logMessage);
                // A null criteria object makes ToString throw here; the catch below then returns
                // it as a failed result.
                logger.LogInfo("BreezeController[getVODFrameMetaData] Criteria: " + criteria.ToString());
                var vodMetadata = serviceDataServer.getVODFrameMetaData(criteria);
                logger.LogInfo("BreezeController[getVODFrameMetaData] VOD metadata: " + JsonHelper.ToJson(vodMetadata));
                // The metadata is serialised twice, once for the log and once for the reply;
                // IsSuccess depends only on the JSON text being non-null.
                result.Message = JsonHelper.ToJson(vodMetadata);
                result.IsSuccess = result.Message != null;
                logger.LogBreezeAPIExit(logMessage);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                result.IsSuccess = false;
                result.Message = ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Writes the frame bytes straight to the ASP.NET response as an attachment named
        /// "vod.bin", bypassing Web API content negotiation, which is why the action returns void.
        /// </summary>
        [System.Web.Http.HttpGet]
        public void getVODFrame([FromUri] long id)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);
                var result = serviceDataServer.getVODFrame(id);

                HttpResponse response = HttpContext.Current.Response;
                response.ContentType = "application/octet-stream";
                response.AddHeader("Content-Disposition", "attachment; filename=" + HttpUtility.UrlEncode("vod.bin", Encoding.UTF8));
                response.BinaryWrite(result);
                // Flush sends the buffered bytes to the client before End stops further processing
                // of the request.
                response.Flush();
                response.End();

                logger.LogBreezeAPIExit(logMessage);
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                throw;
            }
        }

        /// <summary>
        /// Works like getVODFrame, but the bytes come from getTheoreticalBinary; the download is
        /// still named "vod.bin".
        /// </summary>
        [System.Web.Http.HttpGet]
        public void getTheoreticalBinary([FromUri] long id)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logMessage);
                var result = serviceDataServer.getTheoreticalBinary(id);

                HttpResponse response = HttpContext.Current.Response;
                response.ContentType = "application/octet-stream";
                response.AddHeader("Content-Disposition", "attachment; filename=" + HttpUtility.UrlEncode("vod.bin", Encoding.UTF8));
                response.BinaryWrite(result);
                response.Flush();
                response.End();

                logger.LogBreezeAPIExit(logMessage);
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                throw;
            }
        }
        #endregion

        #region Pulse services
        /// <summary>
        /// Loads the enabled flag, binding type, server name and site name from app settings into
        /// serviceDataServer and then connects. A setting that is missing or is not "true"/"false"
        /// makes bool.Parse throw, and that error comes back as IsSuccess false with the exception
        /// message.
        /// </summary>
        [System.Web.Http.HttpGet]
        public BreezeQueryResult InitializeDataServerService()
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            BreezeQueryResult result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(logMessage);

                serviceDataServer.enabled = bool.Parse(AppSettings.GetAppSetting("DataServerEnabled"));
                serviceDataServer.bindingType = AppSettings.GetAppSetting("DataServerBindingType");
                serviceDataServer.dataServerName = AppSettings.GetAppSetting("DataServerName");
                serviceDataServer.dataServerSiteName = AppSettings.GetAppSetting("DataServerSiteName");
                serviceDataServer.connect();
                result.IsSuccess = true;
                // The UI language is taken from the session's "UICulture" entry before the
                // resource string is read, so the reply message is in the user's language.
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                result.Message = Resources.Controller_DataServerInitialization;
                logger.LogBreezeAPIExit(logMessage);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                result.IsSuccess = false;
                result.Message = ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Same pattern as InitializeDataServerService, but for servicePulseBroker: it uses five
        /// settings, including the port number kept as a string, and bool.Parse failures are
        /// reported the same way.
        /// </summary>
        [System.Web.Http.HttpGet]
        public BreezeQueryResult InitializePulseBrokerService()
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            BreezeQueryResult result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(logMessage);

                servicePulseBroker.enabled = bool.Parse(AppSettings.GetAppSetting("SQPulseBrokerEnabled"));
                servicePulseBroker.bindingType = AppSettings.GetAppSetting("SQPulseBrokerBindingType");
                servicePulseBroker.serverName = AppSettings.GetAppSetting("SQPulseBrokerServerName");
                servicePulseBroker.portNumber = AppSettings.GetAppSetting("SQPulseBrokerPortNumber");
                servicePulseBroker.siteName = AppSettings.GetAppSetting("SQPulseBrokerSiteName");
                servicePulseBroker.connect();
                result.IsSuccess = true;
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                result.Message = Resources.Controller_PulseBrokerServiceInitialization;
                logger.LogBreezeAPIExit(logMessage);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                result.IsSuccess = false;
                result.Message = ex.Message;
                return result;
            }
        }


        /// <summary>
        /// Runs the steps in a fixed order: products cache, then data server, then pulse broker. If
        /// the data server fails, the broker is never tried. Each step failure is thrown and caught
        /// again in this method, so the client receives a localised summary rather than the step's
        /// own message, which the step has already logged.
        /// </summary>
        [System.Web.Http.HttpGet]
        [SessionActionFilter]
        public BreezeQueryResult InitializePulseServices()
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            BreezeQueryResult result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(logMessage);

                // Initialize cache:
                serviceSPF.InitializeProductsCache(_renvatecDataService.GetSPFSession());

                // result is replaced by the step's own object, so on success the object returned
                // is the one created by InitializePulseBrokerService.
                result = InitializeDataServerService();
                if (!result.IsSuccess)
                {
                    logger.LogInfo("[LOG INFO RETURN] Pulse_DataServerService exception thrown.");
                    // The language is set before the resource is read so that the exception text,
                    // which becomes the reply Message, is localised.
                    RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                    throw new Exception(Resources.Pulse_DataServerService);
                }

                result = InitializePulseBrokerService();
                if (!result.IsSuccess)
                {
                    logger.LogInfo("[LOG INFO RETURN] Pulse_EdgeClientService exception thrown.");
                    RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                    throw new Exception(Resources.Pulse_EdgeClientService);
                }

                result.IsSuccess = true;
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                result.Message = Resources.Controller_PulseBrokerServiceInitialization;
                logger.LogBreezeAPIExit(logMessage);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                result.IsSuccess = false;
                result.Message = ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Builds the factory view shown to the client. Without reloadFactory, the cached factory
        /// from serviceSPF is used and factoryUID is ignored; with it, the data service refreshes
        /// the factory by factoryUID and the result is cached again. A null factory makes the
        /// property reads below throw, which ends in the general Pulse error.
        /// </summary>
        [System.Web.Http.HttpGet]
        [SessionActionFilter]
        public PulseFactory GetPulseMachines(string factoryUID, bool reloadFactory)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(logMessage);

                // Get the current factory from cache or from the SPF service
                RENVATECFactory currentFactory = serviceSPF.GetCurrentFactory();

                if (reloadFactory)
                {
                    // Refresh factory
                    currentFactory = _renvatecDataService.RefreshFactoryData(factoryUID, false);
                    // Storing the refreshed factory back means later calls without reloadFactory
                    // also see the new data.
                    serviceSPF.SetCurrentFactory(currentFactory);
                }


                // Create a pulse factory
                PulseFactory pFactory = new PulseFactory() { UID = currentFactory.UID, Name = currentFactory.Name };

                // Populate the pulse factory with pulse machines from the data service
                IList<PulseMachine> dsMachines = serviceDataServer.GetMachineHubs(currentFactory.RENVATECMachines);

                // Each factory machine is copied into a PulseMachine, whether or not the data
                // server knows it; machines with no match keep HasPulseData false and have no
                // hubs.
                foreach (RENVATECMachine machine in currentFactory.RENVATECMachines)
                {
                    PulseMachine pMachine = new PulseMachine()
                    {
                        UID = machine.UID,
                        Name = machine.Name,
                        RENVATECMachineType = machine.RENVATECMachineType,
                        RENVATECMachineStandardTime = machine.RENVATECMachineStandardTime,
                        RENVATECMachinePictureFile = machine.RENVATECMachinePictureFile,
                        RENVATECFilePictureURL = machine.RENVATECFilePictureURL,
                        RENVATECFactoryUID = currentFactory.UID,
                        HasPulseData = false
                    };
                    pMachine.RENVATECFilePictureSmallURL = machine.RENVATECFilePictureSmallURL;
                    // Machines are matched by UID, and when the data server returns duplicates,
                    // the first one wins.
                    var fitMachine = dsMachines.FirstOrDefault(x => x.UID == machine.UID);
                    if (fitMachine != null)
                    {
                        // This machine has pulse data
                        pMachine.HasPulseData = true;
                        pMachine.PulseHubs = fitMachine.PulseHubs;

                        // Grab all sensors from the machine
                        List<PulseSensor> sensors = new List<PulseSensor>();
                        // Sensors from all of the machine's hubs are gathered into one list so the
                        // broker can be asked for all their states in a single call.
                        foreach (PulseHub hub in pMachine.PulseHubs)
                        {
                            sensors.AddRange(hub.PulseSensors);
                        }

                        var serviceStates = servicePulseBroker.GetSensorStates(sensors);

                        foreach (PulseSensor sensor in serviceStates)
                        {
                            // Only sensors the broker marks as selected are attached to the
                            // machine, and only they feed the machine's type states on the next
                            // step.
                            if (sensor.IsSelected)
                            {
                                pMachine.PulseSensors.Add(sensor);
                            }
                        }

                        pMachine.PulseTypeStates = servicePulse.GetMachineSensorStates(pMachine.PulseSensors);
                    }
                    pFactory.PulseMachines.Add(pMachine);
                }

                // Sorting descending on a bool puts true first, so machines with pulse data come
                // before those without. Within each group, MachinePulseState sorts ascending, and
                // OrderBy is stable, so ties keep the factory order: A (no data), B (data) and C
                // (data, lower state than B) come out as C, B, A.
                List<PulseMachine> sortedMachines = pFactory.PulseMachines.OrderByDescending(h => h.HasPulseData)
                                                                                    .ThenBy(s => s.PulseTypeStates.MachinePulseState)
                                                                                    .ToList();

                pFactory.PulseMachines.Clear();

                // ToList made sortedMachines a separate list, so clearing the old collection
                // beforehand does not empty the sorted copy.
                pFactory.PulseMachines = new List<PulseMachine>(sortedMachines);

                logger.LogBreezeAPIExit(logMessage);

                return pFactory;
            }
            catch (EndpointNotFoundException ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                throw new Exception(Resources.Pulse_ServiceEndpointException);
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                throw new Exception(Resources.Pulse_GeneralException);
            }
        }

        /// <summary>
        /// hubsJson comes in as a query-string value and is deserialised into a PulseHub list
        /// before the data server records the machine-hub links; the returned bool is the data
        /// server's answer.
        /// </summary>
        [System.Web.Http.HttpGet]
        [SessionActionFilter]
        public bool SavePulseMachineHubs(string machineUID, string machineName, string hubsJson)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            bool result = false;
            try
            {
                logger.LogBreezeAPIEnter(logMessage);
                var hubs = JsonHelper.ToObject<List<PulseHub>>(hubsJson);
                result = serviceDataServer.SetMachineHubRelationship(machineUID, machineName, hubs);
                logger.LogBreezeAPIExit(logMessage);
                return result;
            }
            catch (EndpointNotFoundException ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                // As in GetPulseMachines, the client sees only the localised text; the original
                // error survives only as the logged message.
                throw new Exception(Resources.Pulse_ServiceEndpointException);
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                throw new Exception(Resources.Pulse_SaveException);
            }
        }

        /// <summary>
        /// sensorId and selectedTimeSpan are passed unchanged to the data server. A null result and
        /// any exception both return null, so the client cannot tell missing data from a failed
        /// call.
        /// </summary>
        [System.Web.Http.HttpGet]
        public IQueryable<PulseChartData> GetSensorData(string sensorId, int selectedTimeSpan)
        {
            string logMessage = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(logMessage);
                IList<PulseChartData> sensorData = serviceDataServer.GetSensorData(sensorId, selectedTimeSpan);

                if (sensorData == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] No sensor data found.");
                    logger.LogBreezeAPIExit(logMessage);
                    return null;
                }

                logger.LogBreezeAPIExit(logMessage);
                return sensorData.AsQueryable();
            }
            catch(Exception ex)
            {
                logger.LogError(ex.Message);
                logger.LogBreezeAPIExit(logMessage);
                return null;
            }
        }
        #endregion
    }
}
