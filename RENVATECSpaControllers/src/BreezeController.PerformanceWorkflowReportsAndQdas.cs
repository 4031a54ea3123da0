/*
 * Exposes HTTP GET actions that serve report lists, factory performance data, completed-workflow
 * pages and exports, a machine relocation, the QDAS address and part, revision and status data.
 * Each action builds one log tag from the reflected type name and method name. It logs entry,
 * calls `_renvatecDataService`, `serviceSPF` or `serviceQDAS`, and logs exit on both the success
 * and the error path. Most actions re-throw errors. `RelocateMachineToFactory` and
 * `InitializeQDASRepository` put the error into a `BreezeQueryResult`, `GetProductsList` returns
 * null, and `GetQdasUrl` throws a generic exception. The two Excel exports and `GetCadFile` write
 * straight to `HttpContext.Current.Response` and return nothing. The session "UICulture" value is
 * applied before localized resource text is read. `GetQdasPartsList` depends on call order: it
 * first sets the QDAS enabled flag, then primes the SPF products cache, and only then reads parts.
 */
using System;
using System.Linq;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using Breeze.WebApi;
using RENVATEC.Data;
using RENVATEC.Data.Interfaces;
using RENVATEC.Data.Models;
using RENVATEC.Service.Interfaces;
using RENVATEC.Spa.Helper;
using RENVATEC.Unity;
using RENVATEC.Unity.Attributes;
using Microsoft.Practices.Unity;
using System.ServiceModel;
using Newtonsoft.Json;
using System.Text;
using System.Reflection;
using RENVATECStrings.Properties;

namespace RENVATEC.Spa.Controllers
{
    /// <summary>
    /// The Web API Controller for RENVATEC
    /// </summary>
    public partial class BreezeController : ApiController
    {
        #region Session ActionAttribute

        /// <summary>
        /// Get production currency list.
        /// </summary>
        /// <returns>The production currency list.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<string> GetFactoryProductionCurrencyList()
        {
            // `ReflectedType` may be null, so the tag falls back to an empty type name. The tag is
            // then reused unchanged for the entry, exit and error logs of this call.
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
                logger.LogBreezeAPIEnter(msgFormat);
                // The currency list comes entirely from the data service. This action only wraps
                // it for the client.
                var result = _renvatecDataService.GetFactoryProductionCurrencyList();
                logger.LogBreezeAPIExit(msgFormat);
                // A null list from the service reaches the client as null rather than as an empty
                // query. A non-null list is exposed through `AsQueryable` over the in-memory
                // result.
                return result != null ? result.AsQueryable() : null;
            }
            catch (Exception e)
            {
                // The exception is logged and the exit is logged, so every logged entry has a
                // matching exit. The bare `throw` keeps the original stack trace.
                logger.LogError(e.Message, e);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }

        /// <summary>
        /// Get machine categories.
        /// </summary>
        /// <returns>The machine categories.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<string> GetMachineCategories()
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
                logger.LogBreezeAPIEnter(msgFormat);
                // The category names are returned as the service produced them, with no filtering
                // or sorting here.
                var result = _renvatecDataService.GetMachineCategories();
                logger.LogBreezeAPIExit(msgFormat);
                return result != null ? result.AsQueryable() : null;
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, e);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }

        /// <summary>
        /// Gets the machine category types.
        /// </summary>
        /// <returns>The machine category types.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<string> GetMachineCategoryTypes(string categoryName)
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
                logger.LogBreezeAPIEnter(msgFormat);
                // `categoryName` is forwarded unchanged. This action does not check it for null or
                // empty.
                var result = _renvatecDataService.GetMachineCategoryTypes(categoryName);
                logger.LogBreezeAPIExit(msgFormat);
                return result != null ? result.AsQueryable() : null;
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, e);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }

        /// <summary>
        /// Create the device performance data for factory Report
        /// </summary>
        /// <returns>The device performance data.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReportData> CreateDevicePerformanceDataForFactories(string dateFilter)
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // `dateFilter` is passed through as the raw query-string text. Any parsing happens
                // inside the service.
                var result = _renvatecDataService.CreateDevicePerformanceDataForFactories(dateFilter);
                if (result != null)
                {
	                logger.LogBreezeAPIExit(msgFormat);
                    return result.AsQueryable();
                }
	            // A null result is logged at info level so that an empty report can be told apart
	            // from a failure in the log.
	            logger.LogInfo("[LOG INFO RETURN] No device performance data for factories found.");
	            logger.LogBreezeAPIExit(msgFormat);
                return null;
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, e);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }

        /// <summary>
        /// Create the operator performance data for factory Report
        /// </summary>
        /// <returns>The operator performance data.</returns>
        [HttpGet]
        public IQueryable<RENVATECReportData> CreateOperatorPerformanceDataForFactories(string dateFilter)
        {
            // This action is marked only with `HttpGet`. Unlike its device counterpart above, it
            // has no `SessionActionFilter`.
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                var result = _renvatecDataService.CreateOperatorPerformanceDataForFactories(dateFilter);
                if (result != null)
                {
	                logger.LogBreezeAPIExit(msgFormat);
                    return result.AsQueryable();
                }
				logger.LogInfo("[LOG INFO RETURN] No operator performance data for factories found.");
				logger.LogBreezeAPIExit(msgFormat);
                return null;
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, e);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }

        #endregion

        #region Session ActionAttribute
        /// <summary>
        /// Create the completed workflow report.
        /// </summary>
        /// <param name="startDate">The query start date.</param>
        /// <param name="endDate">The query end date.</param>
        /// <param name="workflowName">The workflow name.</param>
        /// <param name="objectType">The workflow object type.</param>
        /// <param name="displayCount">The page count.</param>
        /// <param name="pageIndex">The page index.</param>
        /// <param name="isGetFromDB">Indicated whether must reload report from db.</param>
        /// <returns>The completed workflows of the requested page.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECWorkflow> CreateCompletedWorkflowReportData(string startDate, string endDate, string workflowName,
             string objectType, int displayCount, int pageIndex,  bool isGetFromDB)
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // Both date strings are converted by `GetDateTime` before the query. `isGetFromDB`
                // is forwarded so the service can decide whether to reload the data.
                var datas = _renvatecDataService.CreateCompletedWorkflowReportData(this.GetDateTime(startDate), this.GetDateTime(endDate),
                    workflowName, isGetFromDB);
                if (datas == null)
                {
					logger.LogInfo("[LOG INFO RETURN] No workflow report data found.");
					logger.LogBreezeAPIExit(msgFormat);
                    return null;
                }

                ////filter here
                if (!string.IsNullOrEmpty(objectType))
                {
                    // The object-type filter uses exact, case-sensitive string equality. An empty
                    // or null `objectType` keeps every row.
                    datas = datas.Where(p => p.RENVATECWorkflowObjectType == objectType).ToList();
                }

                // Page numbers are 1-based, so a page index of 0 is read as the first page.
                if (pageIndex == 0)
                {
                    pageIndex++;
                }

                // A display count of 0 turns paging off. The whole filtered list is returned, and
                // no page count is written to `Note`.
                if (displayCount == 0)
                {
	                logger.LogBreezeAPIExit(msgFormat);
                    return datas.AsQueryable();
                }

                // Keeps the rows whose list position falls in the range
                // [(pageIndex-1)*displayCount, pageIndex*displayCount). For example, pageIndex 2
                // with displayCount 10 keeps positions 10 to 19.
                var result = datas.Where(p => (datas.IndexOf(p) >= (pageIndex - 1) * displayCount) && (datas.IndexOf(p) < pageIndex * displayCount)).ToList();       
                if (result.Count > 0)
                {                    
                    RENVATECWorkflow first = result[0];
                    // This is a ceiling division with a minimum of 1. For example, 25 rows at 10
                    // per page gives 2 + 1 = 3 pages, and 5 rows gives 5/10 = 0, which becomes 1.
                    int pagecount = datas.Count / displayCount > 0 ? datas.Count / displayCount + (datas.Count % displayCount > 0 ? 1 : 0) : 1;
                    // The total page count travels to the client in the `Note` field of the first
                    // row on the page.
                    first.Note = pagecount.ToString();
	                logger.LogBreezeAPIExit(msgFormat);
                    return result.AsQueryable();
                }
				// A page past the end of the data yields no rows, and the client receives null.
				logger.LogInfo("[LOG INFO RETURN] No completed workflow report data found.");
				logger.LogBreezeAPIExit(msgFormat);
                return null;
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, e);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }


        /// <summary>
        /// Create completed workflows excel file.
        /// </summary>
        /// <param name="workflowName">The workflow name.</param>
        /// <param name="startDate">The start date.</param>
        /// <param name="endDate">The end date.</param>
        [SessionActionFilter]
        [HttpGet]
        public void CreateCompletedWorkflowsExcel(string workflowName, string startDate, string endDate)
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // The export always asks for fresh data by passing `true`. Unlike the paged
                // report, it applies no object-type filter and no paging.
                var datas = this._renvatecDataService.CreateCompletedWorkflowReportData(this.GetDateTime(startDate),
                    this.GetDateTime(endDate), workflowName, true);
                // The session culture must be applied before the `Resources` strings below are
                // read, or the headings come out in the wrong language.
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                // The integer from `GetTimeZone` is added as hours to every start and end time in
                // the rows below.
                int timeZone = this.GetTimeZone(startDate);
                StringBuilder data = new StringBuilder(string.Empty);
                // The export is an HTML table sent with an Excel content type. The title's
                // `colspan` of 8 matches the eight heading cells.
                data.Append("<table border=\"1\" width=\"100%\">");
                data.Append("<tr height=\"80\"><td colspan=\"8\" align=\"center\" style='font-size:40px'><b>" + Resources.Client_CompletedWorkflowReport + "</b></td></tr>");
                data.Append("<tr height=\"40\" align=\"left\"><td style='background-color:#8DEEEE'>" + Resources.Client_Number + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_WorkflowName + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_Description + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_UserName + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_SourceType + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_SourceObject + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_StartTime + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_EndTime + "</td></tr>");

                // A null data list still produces a file, containing only the title and heading
                // rows.
                for (int i = 0; datas != null && i < datas.Count; i++)
                {
                    // The row number starts at 1. Times are shifted by the offset and then
                    // formatted as year-month-day hour:minute.
                    data.Append("<tr height=\"40\" align=\"left\"><td>" + (i + 1) + "</td><td>" + datas[i].Name + "</td><td>" + datas[i].Description + "</td><td>" + datas[i].CreationUser + "</td><td>" +
                        datas[i].RENVATECWorkflowObjectType + "</td><td>" + datas[i].RENVATECWorkflowObjectName + "</td><td>" +
                        datas[i].CreationDate.AddHours(timeZone).ToString("yyyy-MM-dd HH:mm") + "</td><td>" + datas[i].TerminationDate.AddHours(timeZone).ToString("yyyy-MM-dd HH:mm") + "</td></tr>");
                }

                data.Append("</table>");

                // The response is set to UTF-8 so that localized headings and names survive the
                // download.
                HttpContext.Current.Response.Charset = "UTF-8";
                HttpContext.Current.Response.ContentEncoding = System.Text.Encoding.UTF8;
                // The fixed file name is URL-encoded for the `Content-Disposition` header, and the
                // attachment form makes the browser save the file rather than show it.
                HttpContext.Current.Response.AppendHeader("Content-Disposition",
                    "attachment;filename=" + HttpUtility.UrlEncode("CompletedWorkflowReport.xls", System.Text.Encoding.UTF8));
                HttpContext.Current.Response.ContentType = "application/ms-excel";
                // The table is written, flushed and the response is ended, so nothing else is
                // appended to the file.
                HttpContext.Current.Response.Write(data);
                HttpContext.Current.Response.Flush();
                HttpContext.Current.Response.End();
	            logger.LogBreezeAPIExit(msgFormat);
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, e);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }

        /// <summary>
        /// Create completed workflow steps excel file.
        /// </summary>
        /// <param name="workflowUid">The workflow UID.</param>
        /// <param name="workflowName">The workflow name.</param>
        /// <param name="queryTime">The query time.</param>
        [SessionActionFilter]
        [HttpGet]
        public void CreateCompletedWorkflowStepsExcel(string workflowUid, string workflowName, string queryTime)
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // The steps are fetched by workflow UID. The two boolean flags are passed through
                // as given.
                var datas = this._renvatecDataService.GetWorkflowSteps(workflowUid, true, false);
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                // `queryTime` is the only source for the hour offset applied to the step dates.
                int timeZone = this.GetTimeZone(queryTime);
                StringBuilder data = new StringBuilder(string.Empty);
                data.Append("<table border=\"1\" width=\"100%\">");
                // The title's `colspan` of 7 matches the seven heading cells in the next row.
                data.Append("<tr height=\"80\"><td colspan=\"7\" align=\"center\" style='font-size:40px'><b>" + Resources.Client_WorkflowSteps + "</b></td></tr>");
                data.Append("<tr height=\"40\" align=\"left\"><td style='background-color:#8DEEEE'>" + Resources.Client_Number + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_StepName + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_Description + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_UserName + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_StartTime + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_EndTime + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_Message + "</td></tr>");

                // The loop reads `datas.Count` directly, so a null step list goes to the catch
                // block and is re-thrown.
                for (int i = 0; i < datas.Count; i++)
                {
                    // Step start and completion dates are shifted by the offset but keep only the
                    // date part, with no time of day.
                    data.Append("<tr height=\"40\" align=\"left\"><td>" + (i + 1) + "</td><td>" + datas[i].Name + "</td><td>" + datas[i].Description + "</td><td>" + datas[i].RENVATECWorkflowStepUserName + "</td><td>" +
                        datas[i].SPFStepStartDate.AddHours(timeZone).ToString("yyyy-MM-dd") + "</td><td>" + datas[i].SPFStepCompletedDate.AddHours(timeZone).ToString("yyyy-MM-dd") + "</td><td>" + datas[i].PreviousStepMessage + "</td></tr>");
                }

                data.Append("</table>");

                HttpContext.Current.Response.Charset = "UTF-8";
                HttpContext.Current.Response.ContentEncoding = System.Text.Encoding.UTF8;
                HttpContext.Current.Response.AppendHeader("Content-Disposition",
                    "attachment;filename=" + HttpUtility.UrlEncode(workflowName + "_Steps.xls", System.Text.Encoding.UTF8));
                HttpContext.Current.Response.ContentType = "application/ms-excel";
                HttpContext.Current.Response.Write(data);
                HttpContext.Current.Response.Flush();
                HttpContext.Current.Response.End();
	            logger.LogBreezeAPIExit(msgFormat);
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, e);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }

        #endregion

        #region ClientService

        /// <summary>
        /// Relocate Machine To Factory
        /// </summary>
        /// <param name="machineUid"></param>
        /// <param name="factoryUid"></param>
        /// <param name="newMachineName"></param>
        /// <returns>true means success on complete</returns>
        [SessionActionFilter]
        [HttpGet]
        public BreezeQueryResult RelocateMachineToFactory(string machineUid, string factoryUid, string newMachineName)
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            // The result object is created outside the try block so the catch block can fill in
            // the failure.
            var result = new BreezeQueryResult();
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // Success is decided only by the service call returning without an exception.
                _renvatecDataService.RelocateMachineToFactory(machineUid, factoryUid, newMachineName);
                result.IsSuccess = true;
	            logger.LogBreezeAPIExit(msgFormat);
                return result;
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, e);
                // A failure is reported through `IsSuccess` and `Message` instead of as an HTTP
                // error, so the client always receives a result body.
                result.IsSuccess = false;
                result.Message = e.Message;
                logger.LogBreezeAPIExit(msgFormat);
                return result;
            }
        }

        /// <summary>
        /// Used to get the Qdas Url.
        /// </summary>
        /// <returns>The Qdas Url.</returns>
        [SessionActionFilter]
        [HttpGet]
        public object GetQdasUrl(string defaultServerHost)
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // The "QDasServerName" app setting takes precedence. The host supplied by the
                // client is used only when that setting is missing or empty.
                var serverHost = AppSettings.GetAppSetting("QDasServerName");
                if (string.IsNullOrEmpty(serverHost))
                {
                    serverHost = defaultServerHost;
                }

                var siteName = AppSettings.GetAppSetting("QDasSiteName");
                if (string.IsNullOrEmpty(siteName))
                {
                    // When no site name is configured, the literal "QDasWeb" is used.
                    siteName = "QDasWeb";
                }

                // `CombineUrl` joins the host, the site name and "main.html" into the address
                // returned to the client.
                var url = RENVATECApplication.CombineUrl(serverHost, siteName, "main.html");
	            logger.LogBreezeAPIExit(msgFormat);
                return url;
            }
            catch (Exception e)
            {
                // Only the message is logged, with no exception object. The caller then receives a
                // generic exception instead of the original one.
                logger.LogError(e.Message, null);
                logger.LogBreezeAPIExit(msgFormat);
                throw new Exception("Error loading QS-STAT.");
            }
        }

        /// <summary>
        /// Gets the parts list from QDAS.
        /// </summary>
        /// <returns>The parts list from QDAS.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECPart> GetQdasPartsList()
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // This runs the `InitializeQDASRepository` action in-process to set `QDASEnabled`
                // from configuration. Its returned result is not checked, so this method carries
                // on even if that step failed.
                this.InitializeQDASRepository();
                // The SPF products cache is primed with the current SPF session before the QDAS
                // parts are mapped against it.
                this.serviceSPF.InitializeProductsCache(this._renvatecDataService.GetSPFSession());
                var qdasParts = this.serviceQDAS.GetAllParts();
                // The raw QDAS parts are turned into `RENVATECPart` objects by the SPF service.
                var parts = this.serviceSPF.GetQdasPartsList(qdasParts);
	            logger.LogBreezeAPIExit(msgFormat);
                return parts != null ? parts.AsQueryable() : null;
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, null);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }

        /// <summary>
        /// Initializes the QDAS repository.
        /// </summary>
        /// <returns>The result of initializing QDAS repository.</returns>
        [HttpGet]
        public BreezeQueryResult InitializeQDASRepository()
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            var initResult = new BreezeQueryResult();
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // `Boolean.Parse` accepts only "true" or "false" (case-insensitive). A missing or
                // different value throws, and that lands in the failure result below.
                serviceQDAS.QDASEnabled = Boolean.Parse(AppSettings.GetAppSetting("QDASEnabled"));
                initResult.IsSuccess = true;
                // The culture is applied before the localized success message is read.
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                initResult.Message = Resources.Controller_QdasInitialization;
	            logger.LogBreezeAPIExit(msgFormat);
                return initResult;
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, null);
                logger.LogBreezeAPIExit(msgFormat);
                // A failure is returned as a result with the exception message rather than thrown.
                // No `SessionActionFilter` is applied to this action.
                initResult.IsSuccess = false;
                initResult.Message = e.Message;
                return initResult;
            }
        }

        /// <summary>
        /// Used to get the products list.
        /// </summary>
        /// <returns>The products list.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECPart> GetProductsList()
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // The products cache is filled from the current SPF session before the product
                // list is read from it.
                this.serviceSPF.InitializeProductsCache(this._renvatecDataService.GetSPFSession());
                var parts = this.serviceSPF.GetProductsList();
	            logger.LogBreezeAPIExit(msgFormat);
                return parts != null ? parts.AsQueryable() : null;
            }
            catch (Exception e)
            {
                // An error is logged and answered with null, the same value the client gets when
                // the service returns no products.
                logger.LogError(e.Message, null);
                logger.LogBreezeAPIExit(msgFormat);
                return null;
            }
        }

        /// <summary>
        /// Used to gets the product part tree.
        /// </summary>
        /// <param name="selectedProduct">The selected product.</param>
        /// <returns>The product part tree.</returns>
        [SessionActionFilter]
        [HttpGet]
        public RENVATECPart GetProductTree([FromUri] RENVATECPart selectedProduct)
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // `selectedProduct` is bound from the query string, and only its `UID` is used. If
                // it is null, reading `UID` throws, and that error is logged and re-thrown.
                var result = this.serviceSPF.GetProductPartTree(selectedProduct.UID);
	            logger.LogBreezeAPIExit(msgFormat);
                return result != null ? result : null;
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, null);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }

        /// <summary>
        /// Gets the part revisions.
        /// </summary>
        /// <returns>The part revisions.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<MMSCADRevision> GetPartRevisions([FromUri] string partUID)
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                var datas = this.serviceSPF.GetRevisions(partUID);
                // Each revision's inspection plans and product documents are replaced by sorted
                // copies before returning.
                foreach (var item in datas)
                {
                    // Inspection plans are ordered newest version first.
                    var inspectList = item.InspectionPlans.OrderByDescending(s => s.Version).ToList();
                    item.InspectionPlans = inspectList;
                    // The later `OrderByDescending` sets the primary order by document version.
                    // Because LINQ ordering is stable, documents with the same version keep the
                    // name order from the first sort.
                    var proDocList = item.ProductDocuments.OrderBy(p => p.Name).OrderByDescending(s => s.RENVATECProdDocVersion).ToList();
                    item.ProductDocuments = proDocList;
                }
	            logger.LogBreezeAPIExit(msgFormat);
                return datas != null ? datas.AsQueryable() : null;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, null);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }

        /// <summary>
        /// Used to get part cad file.
        /// </summary>
        [HttpGet]
        public void GetCadFile([FromUri] string cadFileUrl)
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // The bytes for the given URL come from the SPF service. This action adds no
                // caching or validation.
                var bytes = this.serviceSPF.GetCadFile(cadFileUrl);
                var response = HttpContext.Current.Response;
                response.ContentType = "application/octet-stream";
                // Every CAD download is offered under the fixed name "cadfile" with a generic
                // binary content type.
                response.AddHeader("Content-Disposition", "attachment; filename=" + HttpUtility.UrlEncode("cadfile", System.Text.Encoding.UTF8));
                // The bytes are written, flushed and the response is ended, so the body holds only
                // the file.
                response.BinaryWrite(bytes);
                response.Flush();
                response.End();
	            logger.LogBreezeAPIExit(msgFormat);
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, null);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }

        /// <summary>
        /// Used to get the current qdas status.
        /// </summary>
        /// <returns>The current qdas status.</returns>
        [HttpGet]
        public IQueryable<MMSCADRevision> GetQdasStatus()
        {
            Type t = MethodBase.GetCurrentMethod().ReflectedType;
            string msgFormat = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (t != null) ? t.FullName : string.Empty, MethodBase.GetCurrentMethod().Name); 
            try
            {
	            logger.LogBreezeAPIEnter(msgFormat);
                // Status is built for the revisions the SPF service currently holds, not for a
                // list supplied by the client.
                var revisions = this.serviceSPF.GetCurrentRevisions();

                if (revisions != null)
                {
                    foreach (var revision in revisions)
                    {
                        // The loaded flag is set even when QDAS returns no characteristics for the
                        // revision.
                        revision.QdasDataLoaded = true;
                        // Characteristics with their status are looked up in QDAS by revision UID.
                        // When any are returned, they are merged into the revision by
                        // `MatchQdasData`.
                        var characteristics = this.serviceQDAS.GetCharacteristicsWithStatus(revision.UID);
                        if (characteristics != null)
                        {
                            this.serviceSPF.MatchQdasData(revision, characteristics);
                        }
                    }
                }

                // Every call logs the current user name together with the QDAS session state.
                logger.LogInfo(GetCurrentUserName() + "  " + this.serviceQDAS.getSessionState());
	            logger.LogBreezeAPIExit(msgFormat);
                return revisions != null ? revisions.AsQueryable() : null;
            }
            catch (Exception e)
            {
                logger.LogError(e.Message, null);
                logger.LogBreezeAPIExit(msgFormat);
                throw;
            }
        }
        #endregion
    }
}
