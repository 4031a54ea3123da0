/*
 * Exposes HTTP GET endpoints on the Breeze Web API controller. Account actions (locking a user,
 * sending a verification, resetting a password by verification code) and machine, user and factory
 * report requests are forwarded to the injected _renvatecDataService, and its results are shaped
 * for the client. Every endpoint builds a log name from the class and method and brackets its work
 * with LogBreezeAPIEnter and LogBreezeAPIExit. On error, the account actions return a
 * BreezeQueryResult with IsSuccess false, the role lookups fall back to an empty list, and the
 * other endpoints log and rethrow. Some endpoints convert date strings with GetDateTime while
 * others pass them on as text, JSON machine or user lists are deserialized with JsonHelper first,
 * and null service results become null responses. The detail text endpoints also page the records
 * in memory or stream them as an HTML table that downloads as an Excel file.
 */
using RENVATEC.Unity.Attributes;
using RENVATEC.Service.Interfaces;
using System.Linq;
using Breeze.WebApi;
using RENVATEC.Service;
using System.Net.Http;
using System.Web.Http;
using Newtonsoft.Json.Linq;
using System.Security.Principal;
using RENVATEC.Spa.Helper;
using RENVATEC.Data.Result;
using RENVATEC.Data;
using System.Drawing.Imaging;
using System;
using System.Collections.Generic;
using System.Net.Http.Formatting;
using System.Net.Http.Headers;
using System.Reflection;
using System.Text;
using System.Web;
using System.Web.Configuration;

namespace RENVATEC.Spa.Controllers
{
    using Properties = RENVATECStrings.Properties;

    public partial class BreezeController : ApiController
    {
        #region Customized Service Inferface

        #region Get RENVATEC Options

        /// <summary>
        /// Get RENVATEC Options.
        /// </summary>
        /// <returns>
        /// RENVATECOptions instance.
        /// </returns>
        [HttpGet]
        public object GetRENVATECOptions()
        {
            // ReflectedType can be null, so the class part of the log name falls back to an empty
            // string rather than throwing.
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            // The formatted name tags both the enter and the exit log lines, so a matching pair
            // can be found for each call.
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // The options object is returned exactly as the service gives it, and Web API
                // serializes it for the client.
                RENVATECOptions options = _renvatecDataService.GetRENVATECOptions();
                logger.LogBreezeAPIExit(methodName);
                return options;
            }
            catch (Exception ex)
            {
                // Log error.
                logger.LogError(ex.Message, ex);
                // The exit is logged on the error path too, so every enter line still has an exit
                // line before the exception leaves the method.
                logger.LogBreezeAPIExit(methodName);
                // A bare throw rethrows the same exception with its original stack trace, so the
                // client sees the service failure and not a new one.
                throw;
            }
        }

        #endregion

        #region Change Status

        #region Lock User

        /// <summary>
        /// Lock the current user.
        /// </summary>
        /// <param name="userName">The login user name.</param>
        /// <returns>Breeze query result object.</returns>
        [HttpGet]
        public BreezeQueryResult LockUser(string userName)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            // The result object is created before the try so that both the success and the failure
            // paths fill in and return the same instance; this endpoint reports service failures
            // through it instead of throwing.
            BreezeQueryResult result = new BreezeQueryResult();

            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // Server and site names are read from application settings on every call and
                // passed to the service together with the user name.
                string serverName = AppSettings.GetAppSetting("ServerName");
                string siteName = AppSettings.GetAppSetting("SiteName");
                _renvatecDataService.LockUser(userName, serverName, siteName);
                result.IsSuccess = true;

                // The language is taken from the session's UICulture before any localized resource
                // is read, so the message matches the user's language. It runs only after the lock
                // succeeds, so on a failed lock the exception message is returned instead.
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                // Two localized strings are joined with a single space to form the message shown
                // to the locked-out user.
                result.Message = Properties.Resources.Client_UserLocked + " " + Properties.Resources.Client_ContactAdmin;

                logger.LogBreezeAPIExit(methodName);
                return result;
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                // The failure is returned to the client as data instead of being rethrown, with
                // the raw exception message as the Message text.
                result.IsSuccess = false;
                result.Message = ex.Message;
                logger.LogBreezeAPIExit(methodName);
                return result;
            }
        }

        #endregion

        #region Send Verification

        /// <summary>
        /// Send the verification.
        /// </summary>
        /// <param name="userName">The login user name.</param>
        /// <returns>Breeze query result object.</returns>
        [HttpGet]
        public BreezeQueryResult SendVerification(string userName)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            // On success only IsSuccess is set and Message stays unset, so the client relies on
            // the flag alone.
            BreezeQueryResult result = new BreezeQueryResult();

            try
            {
                logger.LogBreezeAPIEnter(methodName);
                string serverName = AppSettings.GetAppSetting("ServerName");
                string siteName = AppSettings.GetAppSetting("SiteName");
                // The same server and site settings as in LockUser accompany the user name, so all
                // three account actions send the service the same context.
                _renvatecDataService.SendVerification(userName, serverName, siteName);
                result.IsSuccess = true;

                logger.LogBreezeAPIExit(methodName);
                return result;
            }
            catch (Exception ex)
            {
                // Log error.
                logger.LogError(ex.Message, ex);
                // The failure is carried in the result like the other account actions: IsSuccess
                // false and the exception message as text.
                result.IsSuccess = false;
                result.Message = ex.Message;
                logger.LogBreezeAPIExit(methodName);
                return result;
            }
        }

        #endregion

        #region Reset Password By Verification

        /// <summary>
        /// Reset the password by verification.
        /// </summary>
        /// <param name="verificationCode">The verification code.</param>
        /// <param name="newPassword">The new password.</param>
        /// <returns>Breeze query result object.</returns>
        [HttpGet]
        public BreezeQueryResult ResetPasswordByVerification(string verificationCode, string newPassword)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            BreezeQueryResult result = new BreezeQueryResult();

            try
            {
                logger.LogBreezeAPIEnter(methodName);
                string serverName = AppSettings.GetAppSetting("ServerName");
                string siteName = AppSettings.GetAppSetting("SiteName");
                // The verification code and new password are passed to the service unchanged, and
                // no checks are made on them here.
                _renvatecDataService.ResetPasswordByVerification(verificationCode, newPassword, serverName, siteName);
                result.IsSuccess = true;

                logger.LogBreezeAPIExit(methodName);
                return result;
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                // A rejected code or other service error comes back as IsSuccess false with the
                // exception message, not as an HTTP error.
                result.IsSuccess = false;
                result.Message = ex.Message;
                logger.LogBreezeAPIExit(methodName);
                return result;
            }
        }

        #endregion

        #endregion

        #region Get Program Relative Info

        /// <summary>
        /// Get Program Terminated High, Middle, Low Files
        /// </summary>
        /// <param name="programUID">The program UID</param>
        /// <returns>List of RENVATECFiles</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECFile> GetProgramTerminatedFiles(string programUID)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // The service returns a list, which is wrapped as an IQueryable below so Breeze
                // can serve it.
                var resultLists = _renvatecDataService.GetProgramTerminatedFiles(programUID);
                logger.LogBreezeAPIExit(methodName);
                // A null list is returned as null, because calling AsQueryable on null would throw
                // ArgumentNullException.
                return resultLists == null ? null : resultLists.AsQueryable();
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        #endregion

        #region Get Basic Information

        /// <summary>
        /// Get the right currencySymbol
        /// </summary>
        /// <param name="productionCurrency">the production currency returned from machine</param>
        [HttpGet]
        public string GetCurrencySymbol(string productionCurrency)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // The empty string is overwritten by the mapper's result on the next line, so it
                // is never returned.
                string result = "";

                // The currency value reported by the machine is mapped to a symbol by the service.
                result = _renvatecDataService.CurrencyCodeMapper(productionCurrency);
                logger.LogBreezeAPIExit(methodName);
                // Both branches yield the same value, so the mapper's result, null included,
                // reaches the client unchanged.
                return result == null ? null : result;
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        #endregion

        #region Create MachineUsing Detail Chart

        /// <summary>
        /// Create detail chart using data.
        /// </summary>
        /// <param name="machineUID">Machine UID.</param>
        /// <param name="startDate">Search start date.</param>
        /// <param name="endDate">Search end date.</param>
        /// <returns>Object list.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReportData> CreateMachineUsingDetailChartData(string machineUID, string startDate, string endDate)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // Both date strings go through GetDateTime, defined elsewhere in this controller,
                // before the service is called.
                IList<RENVATECReportData> results = _renvatecDataService.CreateMachineUsingDetailChartData(machineUID, this.GetDateTime(startDate), this.GetDateTime(endDate));

                // A null list is checked first because AsQueryable would throw on it; an empty
                // list is still returned as an empty query.
                if (results != null)
                {
                    logger.LogBreezeAPIExit(methodName);
                    return results.AsQueryable();
                }

                // A null result is logged as information and sent to the client as a null
                // response, not as an error.
                logger.LogInfo("[LOG INFO RETURN] Null detail chart data.");
                logger.LogBreezeAPIExit(methodName);
                return null;
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        #endregion

        #region Create MachineUsing Detail Text

        /// <summary>
        /// Get machine using detail data.
        /// </summary>
        /// <param name="machineUid">The machine UID.</param>
        /// <param name="startDate">The start date.</param>
        /// <param name="endDate">The end date.</param>
        /// <param name="displayCount">The display count.</param>
        /// <param name="pageIndex">The page index.</param>
        /// <param name="isGetFromDB">If from DB.</param>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECExecuteRecord> CreateMachineUsingDetailTextData(string machineUID, string startDate, string endDate, int displayCount, int pageIndex, bool isGetFromDB)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // The whole record list for the range is fetched at once, with isGetFromDB passed
                // through, and the paging below is done in memory.
                IList<RENVATECExecuteRecord> datas = _renvatecDataService.CreateMachineUsingDetailTextData(machineUID, this.GetDateTime(startDate), this.GetDateTime(endDate), isGetFromDB);

                // A null list ends the call early with a null response, before any paging.
                if (datas == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null detail text data.");
                    logger.LogBreezeAPIExit(methodName);
                    return null;
                }

                // Pages are 1-based; a pageIndex of 0 is treated as page 1, so 0 and 1 both return
                // the first displayCount records.
                if (pageIndex == 0)
                {
                    pageIndex++;
                }

                // A displayCount of 0 turns off paging and returns every record without the
                // page-count note. The early return also keeps the division by displayCount in the
                // page count from being reached with zero.
                if (displayCount == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] Display count is 0.");
                    logger.LogBreezeAPIExit(methodName);
                    return datas.AsQueryable();
                }

                // Each record's position, found with IndexOf, is kept when it falls in the page
                // window. For example, pageIndex 2 and displayCount 10 keep positions 10 to 19.
                // IndexOf returns the first equal item, so the result rests on how the record type
                // defines equality.
                var results = datas.Where(p => datas.IndexOf(p) >= (pageIndex - 1) * displayCount && datas.IndexOf(p) < pageIndex * displayCount).ToList();

                if (results.Count > 0)
                {
                    // The total page count is written as text into the Note of the first returned
                    // record. For example, 25 records at 10 per page give 25/10 = 2 plus 1 for the
                    // remainder of 5, so "3". With 7 records, 7/10 is 0, so the count is "1".
                    results[0].Note = ((datas.Count / displayCount) > 0 ? ((datas.Count / displayCount) + (datas.Count % displayCount > 0 ? 1 : 0)) : 1).ToString();
                    logger.LogBreezeAPIExit(methodName);
                    return results.AsQueryable();
                }

                // A page past the last one yields an empty window, which is logged and returned as
                // null instead of an empty list.
                logger.LogInfo("[LOG INFO RETURN] No detail text data to return.");
                logger.LogBreezeAPIExit(methodName);
                return null;
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Output Excel file.
        /// </summary>
        /// <param name="machineUID">Machine UID.</param>
        /// <param name="startDate">Start date.</param>
        /// <param name="endDate">End date.</param>
        [SessionActionFilter]
        [HttpGet]
        public void CreateMachineUsingDetailTextExcel(string machineUID, string startDate, string endDate)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodName);

                // The export always calls the service with isGetFromDB set to true and writes
                // every record, with no paging.
                IList<RENVATECExecuteRecord> datas = _renvatecDataService.CreateMachineUsingDetailTextData(machineUID, this.GetDateTime(startDate), this.GetDateTime(endDate), true);

                // The language is set from the session's UICulture so the title and column headers
                // below use the user's language.
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);

                StringBuilder result = new StringBuilder(string.Empty);

                // The export is an HTML table sent with an Excel content type, so a spreadsheet
                // program opens it as a sheet.
                result.Append("<table border=\"1\" width=\"100%\">");

                // The title row spans all five data columns, which are number, machine name,
                // program name, start time and duration.
                result.Append(@"<tr height=""80""><td colspan=""5"" align=""center"" style='font-size:40px'><b>" + Properties.Resources.Client_MachineUsageDetailedText + "</b></td></tr>");

                // The header cells use localized resource text, and their order must match the
                // cell order written for each data row below.
                result.Append(@"<tr height=""40"" align=""left""><td style='background-color:#8DEEEE'>" + Properties.Resources.Client_Number + "</td><td style='background-color:#8DEEEE'>" + Properties.Resources.Client_MachineName + "</td><td style='background-color:#8DEEEE'>" + Properties.Resources.Client_ProgramName + "</td><td style='background-color:#8DEEEE'>" + Properties.Resources.Client_StartTime + "</td><td style='background-color:#8DEEEE'>" + Properties.Resources.Client_Duration + "</td></tr>");

                // The hour offset from GetTimeZone(startDate) is added to every start time. For
                // example, an offset of 8 turns a stored 01:30 into 09:30 in the file.
                int timeZone = GetTimeZone(startDate);

                // Rows are numbered from i + 1 so the first data row shows 1.
                for (int i = 0; i < datas.Count; i++)
                {
                    // Machine and program names are HTML-encoded, so characters such as < or & in
                    // a name cannot change the table's markup. The start time is formatted as
                    // yyyy-MM-dd HH:mm, and the duration is written as it is stored.
                    result.Append(@"<tr height=""40"" align=""left""><td>" +
                        (i + 1) +
                        "</td><td>" +
                        HttpUtility.HtmlEncode(datas[i].RENVATECMachine.Name) +
                        "</td><td>" +
                        HttpUtility.HtmlEncode(datas[i].RENVATECExecuteRecordRoutineName) +
                        "</td><td>" +
                        datas[i].RENVATECExecuteRecordStartTime.AddHours(timeZone).ToString("yyyy-MM-dd HH:mm") +
                        "</td><td>" +
                        datas[i].RENVATECExecuteRecordDuration +
                        "</td></tr>");
                }

                // The table is closed after the last row, and is closed the same way when the list
                // is empty, which gives a file with only the title and header rows.
                result.Append(@"</table>");

                // The charset and content encoding are set to UTF-8 so localized headers and names
                // keep their characters in the file.
                HttpContext.Current.Response.Charset = "UTF-8";
                HttpContext.Current.Response.ContentEncoding = Encoding.UTF8;
                // Content-Disposition marks the response as an attachment, which makes the browser
                // download it; the file name is URL-encoded in UTF-8.
                HttpContext.Current.Response.AppendHeader("Content-Disposition", "attachment;filename=" + HttpUtility.UrlEncode("MachineUsingDetailText.xls", System.Text.Encoding.UTF8));
                HttpContext.Current.Response.ContentType = "application/ms-excel";
                // The method returns void, so the file reaches the client only through this write
                // to the current response, followed by a flush and an end.
                HttpContext.Current.Response.Write(result);
                HttpContext.Current.Response.Flush();
                HttpContext.Current.Response.End();
                // On normal completion the exit is logged only after the response has been
                // written, flushed and ended.
                logger.LogBreezeAPIExit(methodName);
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        #endregion

        #region Roles

        #region GetRENVATECRoles
        /// <summary>
        /// Gets the RENVATEC roles.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECRole> GetRENVATECRoles()
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            // The list starts empty so that, if the service throws, an empty role list is
            // returned, because the assignment inside the try never happens.
            IList<RENVATECRole> roles = new List<RENVATECRole>();
            try
            {
                logger.LogBreezeAPIEnter(methodName);

                roles = _renvatecDataService.GetRENVATECRoles();
            }
            catch (Exception ex)
            {
                // The error is logged but not rethrown, unlike most endpoints in this controller,
                // so the client sees an empty list instead of an error.
                logger.LogError(ex.Message, ex);
            }

            // The exit is logged outside the try, so it runs on both the success and the failure
            // path.
            logger.LogBreezeAPIExit(methodName);
            return roles.AsQueryable();
        }
        #endregion

        #region GetUserRENVATECRoles
        /// <summary>
        /// Gets the user RENVATEC roles.
        /// </summary>
        /// <param name="userUid">The user uid.</param>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECRole> GetUserRENVATECRoles(string userUid)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            // The empty starting list is the fallback for a service failure, the same as in
            // GetRENVATECRoles.
            IList<RENVATECRole> roles = new List<RENVATECRole>();
            try
            {
                logger.LogBreezeAPIEnter(methodName);

                // Roles are looked up for the given user UID, and the value is passed on without
                // being checked here.
                roles = _renvatecDataService.GetUserRENVATECRoles(userUid);
            }
            catch (Exception ex)
            {
                // The failure is logged and swallowed, so the caller gets the empty fallback list.
                logger.LogError(ex.Message, ex);
            }

            logger.LogBreezeAPIExit(methodName);
            return roles.AsQueryable();
        }
        #endregion
        #endregion

        #endregion

        #region Create Graph

        #region Create MachineUsing Pie Chart

        /// <summary>
        /// Create pie chart using data.
        /// </summary>
        /// <param name="machineUID">Machine UID.</param>
        /// <param name="startDate">Search start date.</param>
        /// <param name="endDate">Search end date.</param>
        /// <param name="workTime">Available work time.</param>
        /// <returns>Object list.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReportData> CreateMachineUsingPieChartData(string machineUID, string startDate, string endDate, string workTime)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // Unlike the detail chart, the dates and work time are passed to the service as
                // raw strings, and their parsing is left to it.
                IList<RENVATECReportData> results = _renvatecDataService.CreateMachineUsingPieChartData(machineUID, startDate, endDate, workTime);

                // A non-null list is returned even when empty, while a null list becomes a null
                // response.
                if (results != null)
                {
                    logger.LogBreezeAPIExit(methodName);
                    return results.AsQueryable();
                }

                logger.LogInfo("[LOG INFO RETURN] No pie chart data found.");
                logger.LogBreezeAPIExit(methodName);
                return null;
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        #endregion

        #region Create MachineStatus Time Line Chart

        /// <summary>
        /// Create machine status time line data.
        /// </summary>
        /// <param name="startDate">Search start date.</param>
        /// <param name="endDate">Search end date.</param>
        /// <returns>Object list.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReportData> CreateMachineStatusTimeLineData(string startDate, string endDate)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // The first argument is passed as null, and the dates are converted with
                // GetDateTime; which machines the service then covers is decided by the service.
                IList<RENVATECReportData> results = _renvatecDataService.CreateMachineStatusTimeLineData(null, this.GetDateTime(startDate), this.GetDateTime(endDate));

                if (results != null)
                {
                    logger.LogBreezeAPIExit(methodName);
                    return results.AsQueryable();
                }

                // A null result is logged as information and returned as a null response.
                logger.LogInfo("[LOG INFO RETURN] No time line data found.");
                logger.LogBreezeAPIExit(methodName);
                return null;
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        #endregion

        #region Create MachineUsing Rate Chart

        /// <summary>
        /// Create machine using rate chart data.
        /// </summary>
        /// <param name="machinesJson">Machine list.</param>
        /// <param name="startDate">Search start date.</param>
        /// <param name="endDate">Search end date.</param>
        /// <param name="workTime">Available work time in time range.</param>
        /// <returns>Object list.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReportData> CreateMachineUsingRateChartData(string machinesJson, string startDate, string endDate, string workTime)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // The machine list arrives as a JSON string in the query and is deserialized
                // before use.
                List<RENVATECMachine> machines = JsonHelper.ToObject<List<RENVATECMachine>>(machinesJson);

                // A null or empty machine list ends the call with a null response without calling
                // the service.
                if (machines == null || machines.Count == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] No machines found for rate chart data.");
                    logger.LogBreezeAPIExit(methodName);
                    return null;
                }

                // The dates and work time are forwarded as strings, as in the pie chart endpoint.
                IList<RENVATECReportData> results = _renvatecDataService.CreateMachineUsingRateChartData(machines, startDate, endDate, workTime);

                if (results != null)
                {
                    logger.LogBreezeAPIExit(methodName);
                    return results.AsQueryable();
                }

                // A null service result is logged and returned as null.
                logger.LogInfo("[LOG INFO RETURN] No rate chart data found.");
                logger.LogBreezeAPIExit(methodName);
                return null;
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        #endregion

        #region Create MachineUsing Effective Rate Chart

        /// <summary>
        /// Create machine using effective rate chart data.
        /// </summary>
        /// <param name="machinesJson">Machine list.</param>
        /// <param name="startDate">Search start date.</param>
        /// <param name="endDate">Search end date.</param>
        /// <param name="workTime">Available work time in time range.</param>
        /// <returns>Object list.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReportData> CreateMachineUsingEffectiveChartData(string machinesJson, string startDate, string endDate, string workTime)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // The machine list is deserialized from the JSON query string as in the rate
                // chart.
                List<RENVATECMachine> machines = JsonHelper.ToObject<List<RENVATECMachine>>(machinesJson);

                // A null or empty machine list returns null before the service is called.
                if (machines == null || machines.Count == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] No machines found for effective chart data.");
                    logger.LogBreezeAPIExit(methodName);
                    return null;
                }

                // This mirrors the rate chart call with the same string arguments but asks the
                // service for effective-rate data.
                IList<RENVATECReportData> results = _renvatecDataService.CreateMachineUsingEffectiveChartData(machines, startDate, endDate, workTime);

                if (results != null)
                {
                    logger.LogBreezeAPIExit(methodName);
                    return results.AsQueryable();
                }

                // A null service result is logged as information and returned as null.
                logger.LogInfo("[LOG INFO RETURN] No effective chart data found.");
                logger.LogBreezeAPIExit(methodName);
                return null;
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        #endregion

        #region Create MachineStatus Hours

        /// <summary>
        /// Create machine status hours.
        /// </summary>
        /// <param name="machinesJson">Machine list.</param>
        /// <param name="startDate">Search start date.</param>
        /// <param name="endDate">Search end date.</param>
        /// <param name="workTime">Available work time in time range.</param>
        /// <returns>Object list.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReportData> CreateMachineStatusHours(string machinesJson, string startDate, string endDate, string workTime)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // The JSON machine list is deserialized the same way as for the rate charts.
                List<RENVATECMachine> machines = JsonHelper.ToObject<List<RENVATECMachine>>(machinesJson);

                // A null or empty machine list returns null without calling the service.
                if (machines == null || machines.Count == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] No machines found for machine status hours.");
                    logger.LogBreezeAPIExit(methodName);
                    return null;
                }

                // The dates and work time stay strings, and a null service result is returned as
                // null on the next line.
                IList<RENVATECReportData> results = _renvatecDataService.CreateMachineStatusHours(machines, startDate, endDate, workTime);

                logger.LogBreezeAPIExit(methodName);
                return results == null ? null : results.AsQueryable();
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        #endregion

        #region Create Machines OEE Data

        /// <summary>
        /// Create machines OEE data.
        /// </summary>
        /// <param name="machinesJson">Machines.</param>
        /// <param name="startDate">Search start date.</param>
        /// <param name="endDate">Search end date.</param>
        /// <returns>Object list.</returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECOeeData> CreateMachinesOeeData(string machinesJson, string startDate, string endDate)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // No empty check follows here, so whatever JsonHelper returns, null included, is
                // handed to the service.
                List<RENVATECMachine> machines = JsonHelper.ToObject<List<RENVATECMachine>>(machinesJson);

                // The OEE list comes from the service with the dates still as strings.
                IList<RENVATECOeeData> results = _renvatecDataService.CreateMachinesOeeData(machines, startDate, endDate);

                logger.LogBreezeAPIExit(methodName);
                // A null list becomes a null response; otherwise it is wrapped as an IQueryable.
                return results == null ? null : results.AsQueryable();
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        #endregion

        #region Create Factory OEE Data

        /// <summary>
        /// Create factory OEE data.
        /// </summary>
        /// <param name="factoryUid">Factory UID.</param>
        /// <param name="startDate">Search start date.</param>
        /// <param name="endDate">Search end date.</param>
        /// <returns>Object list.</returns>
        [SessionActionFilter]
        [HttpGet]
        public RENVATECOeeData CreateFactoryOeeData(string factoryUid, string startDate, string endDate)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodName);

                // A single OEE object for the factory is returned directly, null included, with no
                // wrapping or checks.
                RENVATECOeeData results = _renvatecDataService.CreateFactoryOeeData(factoryUid, startDate, endDate);

                logger.LogBreezeAPIExit(methodName);
                return results;
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }

        #endregion     

        #region Get User Working rate histogram

        /// <summary>
        /// Create user rate chart data.
        /// </summary>
        /// <param name="usersJson">The user lists.</param>
        /// <param name="startDate">Search start date.</param>
        /// <param name="endDate">Search end date.</param>
        /// <returns>Object list.</returns>
        [SessionActionFilter]
        [HttpGet]
        public RENVATECReportData CreateUserRateChartData(string usersJson, string startDate, string endDate, string workTimeUnit)
        {
            Type classType = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Properties.Resources.RENVATECLoggerAPIBaseFormat, classType != null ? classType.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(methodName);
                // The user list arrives as a JSON string in the query and is deserialized before
                // use.
                List<RENVATECUser> users = JsonHelper.ToObject<List<RENVATECUser>>(usersJson);

                // A null or empty user list returns null before the service is called.
                if (users == null || users.Count == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] No users found for rate chart data.");
                    logger.LogBreezeAPIExit(methodName);
                    return null;
                }

                // Unlike the machine rate charts, the dates are converted with GetDateTime here,
                // while workTimeUnit is passed as it is.
                IList<RENVATECReportData> results = _renvatecDataService.CreateUserRateChartData(users, this.GetDateTime(startDate), this.GetDateTime(endDate), workTimeUnit);

                // When the service returns no rows, the call ends with a logged null response.
                if (results.Count > 0)
                {
                    // The rows are packed into one object holding three semicolon-separated
                    // strings, not returned as a list.
                    RENVATECReportData responseData = new RENVATECReportData();
                    // Each Select walks the rows in the same order, so the three strings stay
                    // index-aligned. For example, two rows with Data 0.5 and 0.8 give DataList
                    // "0.5;0.8".
                    responseData.DataList = string.Join(";", results.Select(p => p.Data.ToString()).ToArray());
                    responseData.DataList1 = string.Join(";", results.Select(p => p.Data2.ToString()).ToArray());
                    // Names are joined in the same order as the data values, so for rows named A
                    // and B Content is "A;B" and the client can split all three strings on ";" and
                    // pair them by position.
                    responseData.Content = string.Join(";", results.Select(p => p.Name).ToArray());

                    logger.LogBreezeAPIExit(methodName);
                    return responseData;
                }

                logger.LogInfo("[LOG INFO RETURN] No rate chart data found.");
                logger.LogBreezeAPIExit(methodName);
                return null;
            }
            catch (Exception ex)
            {
                // Log error.s
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodName);
                throw;
            }
        }
        #endregion

        #endregion
    }
}
