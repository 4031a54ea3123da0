/*
 * Serves HTTP GET endpoints that fetch measurement chart data, notifications, measurement reports,
 * calibration results, activity logs and factory dashboard data from _renvatecDataService, or that
 * write Excel-style HTML tables and downloaded files straight into the HTTP response. Every
 * endpoint builds a log prefix from its reflected type and method name, logs entry, logs exit on
 * each return path, and in its catch block logs the error and exit before rethrowing. Most
 * endpoints hand a null service result back as null rather than as an empty sequence. The paged
 * searches slice an in-memory list by position and store the total page count as text in the Note
 * of the first item on the page. Date strings pass through GetDateTime before reaching the
 * service, and the exports shift timestamps by the hour offset from GetTimeZone(startDate).
 */
using Breeze.WebApi;
using RENVATEC.Data;
using RENVATEC.Spa.Helper;
using RENVATEC.Unity.Attributes;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Reflection;
using System.Text;
using System.Web;
using System.Linq;
using System.Web.Http;
using RENVATEC.Service.Interfaces;
using RENVATECStrings.Properties;

namespace RENVATEC.Spa.Controllers
{
    public partial class BreezeController : ApiController
    {
        /// <summary>
        /// Parses the selected machines from JSON and asks the data service for qualified chart
        /// data between the two dates. A missing or empty machine list returns null without calling
        /// the service.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReportData> CreateMeasurementQualifiedChartData(string machinesJson, string startDate, string endDate)
        {
            // ReflectedType is read from the running method so the log prefix names this
            // controller; it may be null, which is why the next line falls back to an empty
            // string.
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            // The shared format resource joins the type name and method name into one prefix,
            // which every enter, exit and error log call in this method reuses.
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                // The client sends the machines as one JSON array string in the query, and it is
                // deserialized before any service call.
                var machines = JsonHelper.ToObject<List<RENVATECMachine>>(machinesJson);
                // Both null and an empty list stop here, so the service is never asked for data
                // with no machines.
                if (machines == null || machines.Count == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] No machines found for measurement qualified chart data.");
                    logger.LogBreezeAPIExit(format);
                    return null;
                }

                // Both date strings are converted by GetDateTime, and the whole machine list goes
                // to the service in a single call.
                var measurementReports = _renvatecDataService.CreateMeasurementQualifiedChartData(machines, GetDateTime(startDate), GetDateTime(endDate));
                if (measurementReports != null)
                {
                    logger.LogBreezeAPIExit(format);
                    // AsQueryable only wraps the in-memory list in the IQueryable return type; it
                    // does not query the service again.
                    return measurementReports.AsQueryable();
                }
                else
                {
                    logger.LogInfo("[LOG INFO RETURN] No measurement qualified chart data found.");
                    logger.LogBreezeAPIExit(format);
                    return null;
                }
            }
            catch (Exception ex)
            {
                // The message is the log text and the full exception is attached; exit is still
                // logged, and a bare throw rethrows the original exception with its stack trace.
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        /// <summary>
        /// Passes dateFilter unchanged to the service, which interprets it; this method does no
        /// parsing of its own.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReportData> CreateMeasurementQualifiedChartDataByFilter(string dateFilter)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                var measurementReports = _renvatecDataService.CreateMeasurementQualifiedChartDataByFilter(dateFilter);
                if (measurementReports != null)
                {
                    logger.LogBreezeAPIExit(format);
                    return measurementReports.AsQueryable();
                }
                else
                {
                    // A null service result is logged at info level and sent back as null.
                    logger.LogInfo("[LOG INFO RETURN] No measurement qualified chart data by filter found.");
                    logger.LogBreezeAPIExit(format);
                    return null;
                }
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        /// <summary>
        /// Returns notifications for the given number of days; days is not range-checked here, so
        /// zero or negative values reach the service as sent.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECInfoNotify> GetNotifications(int days)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                var notifications = _renvatecDataService.GetNotifications(days);
                // Exit is logged before the return value is chosen, so one log line covers both
                // the null and the non-null outcome.
                logger.LogBreezeAPIExit(format);
                return notifications != null ? notifications.AsQueryable() : null;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        /// <summary>
        /// Paged report search: service call, early null return, optional unpaged return,
        /// out-of-tolerance filter, keyword filter, then a positional page slice with the page
        /// count in the first item's Note.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReport> SearchMeasurementReport(string machinesJson, string startDate, string endDate, int displayCount, int pageIndex, string keyword, bool isOutTolerance, bool isGetFromDB)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                // The machines JSON is deserialized without a null or empty check, so whatever it
                // yields goes to the service as is.
                var machines = JsonHelper.ToObject<List<RENVATECMachine>>(machinesJson);
                // isGetFromDB is only forwarded to the service; this method does not read it
                // itself.
                var reports = _renvatecDataService.SearchMeasurementReport(machines, GetDateTime(startDate), GetDateTime(endDate), isGetFromDB);
                if (reports == null)
                {
                    logger.LogBreezeAPIExit(format);
                    return null;
                }

                // A negative displayCount or pageIndex means no paging: the full service list
                // comes back, and it skips the tolerance and keyword filters below. For example,
                // displayCount -1 returns every report unfiltered.
                if (displayCount < 0 || pageIndex < 0)
                {
                    logger.LogBreezeAPIExit(format);
                    return reports.AsQueryable();
                }

                if (isOutTolerance)
                {
                    // Keeps only reports whose IsAllDimensionsInTolerance is false; ToList makes a
                    // new list so the IndexOf calls below count positions in the filtered set.
                    reports = reports.Where(p => (!p.IsAllDimensionsInTolerance)).ToList();
                }

                if (!string.IsNullOrEmpty(keyword))
                {
                    string[] words = keyword.Split(' ');
                    bool isContainKeyword = false;
                    IList<RENVATECReport> tmpReports = new List<RENVATECReport>();
                    reports.ToList().ForEach(p =>
                    {
                        foreach (string word in words)
                        {
                            isContainKeyword = p.RENVATECReportReportFile.IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0;
                            if (isContainKeyword)
                            {
                                break;
                            }
                        }

                        if (isContainKeyword)
                        {
                            tmpReports.Add(p);
                        }
                    });
                }
                // The list returned by GetReportsByKeyword replaces reports and is the one that
                // gets paged.
                reports = GetReportsByKeyword(reports, keyword);

                // Pages are one-based; a pageIndex of 0 is treated as page 1 so the slice below
                // starts at index 0.
                if (pageIndex == 0) pageIndex++;
                // Each report's list position decides its page: with displayCount 10 and pageIndex
                // 2, positions 10 through 19 are kept. A displayCount of 0 makes the range empty.
                var data = reports.Where(p => ((reports.IndexOf(p) >= (pageIndex - 1) * displayCount) && (reports.IndexOf(p) < pageIndex * displayCount))).ToList();
                // A page past the end gives an empty slice and falls through to the null return
                // below.
                if (data.Count > 0)
                {
                    // Page count is Count divided by displayCount, rounded up, with a minimum of
                    // 1. For 23 reports at 10 per page, 23/10 = 2 and remainder 3 adds 1, giving
                    // "3". For 5 reports, 5/10 = 0, so "1". This line is reached only when the
                    // slice is non-empty, which needs a positive displayCount.
                    data[0].Note = ((reports.Count / displayCount) > 0 ? (reports.Count / displayCount + ((reports.Count % displayCount) > 0 ? 1 : 0)) : 1).ToString();
                    logger.LogBreezeAPIExit(format);
                    return data.AsQueryable();
                }

                logger.LogInfo("[LOG INFO RETURN] No measurement reports found.");
                logger.LogBreezeAPIExit(format);
                return null;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        /// <summary>
        /// Searches reports for one machine by wrapping its UID in a one-element machine list and
        /// reusing the shared service search; there is no paging or filtering.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReport> SearchMeasurementReportByMachine(string machineUID, string startDate, string endDate, bool isGetFromDB)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                var machines = new List<RENVATECMachine>();
                // Only UID is set on this machine object, and every other property keeps its
                // default.
                machines.Add(new RENVATECMachine { UID = machineUID });
                var reports = _renvatecDataService.SearchMeasurementReport(machines, GetDateTime(startDate), GetDateTime(endDate), isGetFromDB);
                if (reports != null)
                {
                    logger.LogBreezeAPIExit(format);
                    return reports.AsQueryable();
                }
                else
                {
                    logger.LogInfo("[LOG INFO RETURN] No measurement reports by machine found.");
                    logger.LogBreezeAPIExit(format);
                    return null;
                }
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        /// <summary>
        /// Forwards the queryCount string to the service unchanged and returns its list.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECReport> SearchMeasurementReportByCount(string queryCount)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                var reports = _renvatecDataService.SearchMeasurementReportByCount(queryCount);
                if (reports == null)
                {
                    // A null service result is logged and returned as null here.
                    logger.LogInfo("[LOG INFO RETURN] No measurement reports by count found.");
                    logger.LogBreezeAPIExit(format);
                    return null;
                }

                logger.LogBreezeAPIExit(format);
                return reports != null ? reports.AsQueryable() : null;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        /// <summary>
        /// Forwards machineUid and queryCount to the service unchanged and returns the calibration
        /// files it gives back.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECFile> SearchCalibrationResultsByCount(string machineUid, string queryCount)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                var results = _renvatecDataService.SearchCalibrationResultsByCount(machineUid, queryCount);
                if (results == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] No calibration reports by count found.");
                    logger.LogBreezeAPIExit(format);
                    return null;
                }

                logger.LogBreezeAPIExit(format);
                return results != null ? results.AsQueryable() : null;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        /// <summary>
        /// Paged calibration file search for one machine. It differs from SearchMeasurementReport:
        /// a displayCount of 0 returns everything, and a page past the end returns the full unpaged
        /// list instead of null.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECFile> SearchCalibrationResultsByMachine(string machineUid, string startDate, string endDate, int displayCount, int pageIndex, bool isGetFromDB)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                var datas = _renvatecDataService.SearchCalibrationResults(machineUid, GetDateTime(startDate), GetDateTime(endDate), isGetFromDB);
                if (datas == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] No calibration results by machine found.");
                    logger.LogBreezeAPIExit(format);
                    return null;
                }

                // Pages are one-based; 0 becomes page 1 before the slice arithmetic.
                if (pageIndex == 0) pageIndex++;

                // With a displayCount of 0, the whole list comes back unpaged and with no Note,
                // and the division below never sees zero.
                if (displayCount == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] Display count is 0.");
                    logger.LogBreezeAPIExit(format);
                    return datas.AsQueryable();
                }

                // For pageIndex 3 and displayCount 5, list positions 10 through 14 are kept.
                var data = datas.Where(p => ((datas.IndexOf(p) >= (pageIndex - 1) * displayCount) && (datas.IndexOf(p) < pageIndex * displayCount))).ToList();
                if (data.Count > 0)
                {
                    // Page count uses the same round-up rule: 12 files at 5 per page give 12/5 =
                    // 2, and remainder 2 adds 1, so "3".
                    data[0].Note = ((datas.Count / displayCount) > 0 ? (datas.Count / displayCount + ((datas.Count % displayCount) > 0 ? 1 : 0)) : 1).ToString();
                    logger.LogBreezeAPIExit(format);
                    return data.AsQueryable();
                }

                // When the requested page holds nothing, the full list is returned and no item
                // gets a Note.
                logger.LogBreezeAPIExit(format);
                return datas.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

       /// <summary>
       /// Exports a machine's calibration files as an HTML table. It is sent with an Excel content
       /// type and an .xls attachment name, and it writes into the response instead of returning a
       /// value.
       /// </summary>
       [SessionActionFilter]
        [HttpGet]
        public void CreateMachineCalibrationResultsExcel(string machineUID, string startDate, string endDate)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                // The fourth argument is fixed to true here, where the paged search passes the
                // client's isGetFromDB.
                var files = _renvatecDataService.SearchCalibrationResults(machineUID, GetDateTime(startDate), GetDateTime(endDate), true);
                // The language is set from the session's UICulture value before any Resources text
                // is read for the title and headers.
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                StringBuilder htmlData = new StringBuilder(string.Empty);

                {
                    htmlData.Append("<table border=\"1\" width=\"100%\">");
                    htmlData.Append("<tr height=\"80\"><td colspan=\"5\" align=\"center\" style='font-size:40px'><b>" + Resources.Client_MachineCalibrationResults + "</b></td></tr>");
                    // Header cells, in order: number, user name, creation date and file name.
                    htmlData.Append("<tr height=\"40\" align=\"left\"><td style='background-color:#8DEEEE'>" + Resources.Client_Number + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_UserName + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_CreationDate + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_File + "</td></tr>");

                    // GetTimeZone(startDate) gives a whole-hour offset added to each CreationDate;
                    // an offset of 9 turns 01:30 into 10:30.
                    int offset = GetTimeZone(startDate);
                    // The null check sits in the loop condition, so a null service result still
                    // yields a table with only the title and header rows.
                    for (int i = 0; files != null && i < files.Count; i++)
                    {
                        // User and file names are HTML-encoded because they are placed into
                        // markup, and the row number is one-based (i + 1).
                        htmlData.Append("<tr height=\"40\" align=\"left\"><td>" + (i + 1) + "</td><td>" + HttpUtility.HtmlEncode(files[i].CreationUser) + "</td><td>" + files[i].CreationDate.AddHours(offset).ToString("yyyy-MM-dd HH:mm") + "</td><td>" + HttpUtility.HtmlEncode(files[i].FileName) + "</td></tr>");
                    }
                    htmlData.Append("</table>");
                }

                // UTF-8 charset and encoding are set before writing so that non-ASCII resource
                // text and names are encoded as UTF-8 in the download.
                HttpContext.Current.Response.Charset = "UTF-8";
                HttpContext.Current.Response.ContentEncoding = Encoding.UTF8;
                // The attachment disposition makes the browser download the content, and the file
                // name is URL-encoded for the header.
                HttpContext.Current.Response.AppendHeader("Content-Disposition", "attachment;filename=" + HttpUtility.UrlEncode("MachineCalibrationResults.xls", Encoding.UTF8));
                HttpContext.Current.Response.ContentType = "application/ms-excel";
                HttpContext.Current.Response.Write(htmlData);
                HttpContext.Current.Response.Flush();
                // Flush sends the buffered table, and Response.End ends the request, so nothing
                // after it adds output.
                HttpContext.Current.Response.End();

                logger.LogBreezeAPIExit(format);
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        /// <summary>
        /// Paged activity log search: users come from JSON, activities are filtered by keyword on
        /// Operation, then sliced like SearchMeasurementReport, with an empty page giving null.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECActivity> SearchLogData(string usersJson, string startDate, string endDate, int displayCount, int pageIndex, string keyword, bool isGetFromDB)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                var users = JsonHelper.ToObject<List<RENVATECUser>>(usersJson);
                // The fourth argument is passed as null and the last as true; the other arguments
                // come from the request.
                var activities = _renvatecDataService.SearchLogData(GetDateTime(startDate), GetDateTime(endDate), users, null, isGetFromDB, true);

                // The whole keyword is matched as one case-insensitive substring of Operation; it
                // is not split into words.
                if (!string.IsNullOrEmpty(keyword))
                {
                    activities = activities.Where(p => p.Operation.IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0).ToList();
                }

                if (pageIndex == 0) pageIndex++;
                // For pageIndex 1 and displayCount 20, positions 0 through 19 are kept. A
                // displayCount of 0 gives an empty slice and therefore a null result.
                var data = activities.Where(p => ((activities.IndexOf(p) >= (pageIndex - 1) * displayCount) && (activities.IndexOf(p) < pageIndex * displayCount))).ToList();
                if (data.Count > 0)
                {
                    // Same round-up page count: 41 activities at 20 per page give 41/20 = 2, and
                    // remainder 1 adds 1, so "3".
                    data[0].Note = ((activities.Count / displayCount) > 0 ? (activities.Count / displayCount + ((activities.Count % displayCount) > 0 ? 1 : 0)) : 1).ToString();
                    logger.LogBreezeAPIExit(format);
                    return data.AsQueryable();
                }

                logger.LogInfo("[LOG INFO RETURN] No search log data found.");
                logger.LogBreezeAPIExit(format);
                return null;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        /// <summary>
        /// Exports the activity log for the chosen users and dates as a three-column HTML table
        /// downloaded as Log.xls, with the same keyword filter as SearchLogData and no paging.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public void LogDataToExcel(string usersJson, string startDate, string endDate, string keyword)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                var users = JsonHelper.ToObject<List<RENVATECUser>>(usersJson);
                // isGetFromDB is fixed to true for the export instead of coming from the client.
                var activities = _renvatecDataService.SearchLogData(GetDateTime(startDate), GetDateTime(endDate), users, null, true, true);
                if (!string.IsNullOrEmpty(keyword))
                {
                    activities = activities.Where(p => p.Operation.IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0).ToList();
                }

                // The language is set from the session after the search but before any Resources
                // text is read for the table.
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                int offset = GetTimeZone(startDate);
                StringBuilder htmlData = new StringBuilder(string.Empty);

                {
                    htmlData.Append("<table border=\"1\" width=\"100%\">");
                    htmlData.Append("<tr height=\"80\"><td colspan=\"3\" align=\"center\" style='font-size:40px'><b>" + Resources.Client_Log + "</b></td></tr>");
                    htmlData.Append("<tr height=\"40\" align=\"left\"><td style='background-color:#8DEEEE'>" + Resources.Client_DateTime + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_UserName + "</td><td style='background-color:#8DEEEE'>" + Resources.Client_Operation + "</td></tr>");

                    // One row per activity in the order the service returned them.
                    for (int i = 0; i < activities.Count; ++i)
                    {
                        // OperationDate is shifted by the same whole-hour offset, and the user
                        // name and operation text are HTML-encoded.
                        htmlData.Append("<tr height=\"40\" align=\"left\"><td>" + activities[i].OperationDate.AddHours(offset).ToString("yyyy-MM-dd HH:mm") + "</td><td>" + HttpUtility.HtmlEncode(activities[i].UserName) + "</td><td>" + HttpUtility.HtmlEncode(activities[i].Operation) + "</td></tr>");
                    }
                    htmlData.Append("</table>");
                }

                HttpContext.Current.Response.Charset = "UTF-8";
                HttpContext.Current.Response.ContentEncoding = Encoding.UTF8;
                // The fixed name Log.xls is URL-encoded for the Content-Disposition header.
                HttpContext.Current.Response.AppendHeader("Content-Disposition", "attachment;filename=" + HttpUtility.UrlEncode("Log.xls", Encoding.UTF8));
                HttpContext.Current.Response.ContentType = "application/ms-excel";
                HttpContext.Current.Response.Write(htmlData);
                HttpContext.Current.Response.Flush();
                HttpContext.Current.Response.End();

                logger.LogBreezeAPIExit(format);
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        /// <summary>
        /// Gets a file URL from the service, downloads the whole file over HTTP into memory, then
        /// sends it to the client as a binary attachment named after the last URL segment.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public void GetFileUrl(string modelUid, bool isReport)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                var fileUrl = _renvatecDataService.GetFileUrl(modelUid, isReport);
                // A null or empty URL ends the call with nothing written to the response.
                if (string.IsNullOrEmpty(fileUrl))
                {
                    logger.LogInfo("[LOG INFO RETURN] No file path found.");
                    logger.LogBreezeAPIExit(format);
                    return;
                }

                // The file name is the text after the last '/': ".../reports/a.pdf" gives "a.pdf".
                // With no '/', LastIndexOf gives -1, index becomes 0, and the whole URL is used.
                var index = fileUrl.LastIndexOf("/") + 1;
                var fileName = fileUrl.Substring(index, fileUrl.Length - index);

                Stream responseStream = null;
                // GetResponse blocks until the remote server answers; an HTTP error status throws
                // WebException, which the catch block logs and rethrows.
                responseStream = ((HttpWebRequest)WebRequest.Create(fileUrl)).GetResponse().GetResponseStream();
                if (responseStream == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Response stream not found.");
                    logger.LogBreezeAPIExit(format);
                    return;
                }

                using (MemoryStream ms = new MemoryStream())
                {
                    // The file is copied in 64 KB chunks, and the loop stops when Read returns 0
                    // at the end of the stream.
                    byte[] bytes = new byte[65536];
                    int length;
                    while ((length = responseStream.Read(bytes, 0, bytes.Length)) > 0)
                        ms.Write(bytes, 0, length);
                    // Closing the stream frees its connection; left open, it holds one of the few allowed per host.
                    responseStream.Close();
                    // ToArray copies the buffered bytes, so the whole file is in memory before any
                    // of it is written to the response.
                    byte[] buffer = ms.ToArray();
                    ms.Close();

                    HttpResponse response = HttpContext.Current.Response;
                    // The generic binary content type lets the file download whatever its real
                    // type is.
                    response.ContentType = "application/octet-stream";
                    response.AddHeader("Content-Disposition", "attachment; filename=" + HttpUtility.UrlEncode(fileName, Encoding.UTF8));
                    response.BinaryWrite(buffer);
                    response.Flush();
                    response.End();
                }

                logger.LogBreezeAPIExit(format);
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECMachineTemperature> GetMachineTemperatures(string machineUID, string startDate, string endDate)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                var temperatures = default(IList<RENVATECMachineTemperature>);
                if (temperatures != null)
                {
                    logger.LogBreezeAPIExit(format);
                    return temperatures.AsQueryable();
                }
                else
                {
                    logger.LogInfo("[LOG INFO RETURN] No machine temperature data found.");
                    logger.LogBreezeAPIExit(format);
                    return null;
                }
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }

        /// <summary>
        /// Passes dateFilter unchanged to the service and returns the factory list for the
        /// dashboard, or null when the service gives none.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECFactory> CreateFactoriesDashboardReportData(string dateFilter)
        {
            var declaringType = MethodBase.GetCurrentMethod().ReflectedType;
            var declaringTypeName = declaringType != null ? declaringType.FullName : string.Empty;
            var format = string.Format(Resources.RENVATECLoggerAPIBaseFormat, declaringTypeName, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(format);

                var factories = _renvatecDataService.CreateFactoriesDashboardReportData(dateFilter);
                if (factories != null)
                {
                    logger.LogBreezeAPIExit(format);
                    return factories.AsQueryable();
                }
                else
                {
                    logger.LogInfo("[LOG INFO RETURN] No factories dashboard report data found.");
                    logger.LogBreezeAPIExit(format);
                    return null;
                }
            }
            catch (Exception ex)
            {
                // As in the other endpoints, the error and exit are logged and the original
                // exception is rethrown to the Web API pipeline.
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(format);
                throw;
            }
        }
    }

}
