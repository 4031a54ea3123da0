/*
 * Checks the report, chart, search and export endpoints against fixed seeded records. It uses the
 * two-day window From to To and the JSON lists Machines and Users. LoggedIn signs in and asserts
 * that Factory A becomes current, because the factory-scoped endpoints read it from the session.
 * Most expected values are worked out from the seeded run and login durations. The last test
 * reruns several queries over a window with no records and expects empty or zero results.
 */
using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace RENVATECWeb.Tests
{
    /// <summary>Reports, charts and exports, computed from the stand-in's seeded records of 4 and 5 March 2024.</summary>
    [Collection("web")]
    public class ReportTests
    {
        /// <summary>
        /// Sent as machinesJson. The charts that take it return one entry per listed machine, as
        /// the counts of two below show.
        /// </summary>
        private const string Machines = "[{\"UID\":\"MAC_1\"},{\"UID\":\"MAC_2\"}]";
        private const string Users = "[{\"UID\":\"USR_admin\"},{\"UID\":\"USR_operator\"}]";
        /// <summary>
        /// Both ends are UTC and span two whole days, which gives the 48-hour base of the rate
        /// checks.
        /// </summary>
        private static readonly (string, object) From = ("startDate", "2024-03-04T00:00:00Z"), To = ("endDate", "2024-03-06T00:00:00Z");
        private readonly WebApp app;

        public ReportTests(WebApp app)
        {
            this.app = app;
        }

        private Browser LoggedIn()
        {
            var browser = new Browser(app);
            browser.Login();
            Assert.True((bool)browser.Get("SetCurrentFactory", ("factoryName", "Factory A")));
            return browser;
        }

        [Fact]
        public void UsageChartsAddUpTheRunsOfTheMachine()
        {
            var browser = LoggedIn();
            // Two runs of Housing check on CMM-01: 60 and 45 minutes.
            JToken detail = browser.Get("CreateMachineUsingDetailChartData", ("machineUID", "MAC_1"), From, To);
            // Content is the summed run time, 60 + 45 = 105 minutes, formatted as 01:45:00.
            Assert.Equal("01:45:00", (string)detail.Single(d => (string)d["Name"] == "Housing check")["Content"]);
            // The text lists the fault of the first run as a row of its own: three rows, page 2 of 2 holds the second run.
            JToken text = browser.Get("CreateMachineUsingDetailTextData", ("machineUID", "MAC_1"), From, To, ("displayCount", 2), ("pageIndex", 2), ("isGetFromDB", true));
            // ToUniversalTime keeps the check independent of the host's time zone. DateTime
            // equality compares ticks only, so the expected value's unspecified Kind does not
            // matter.
            Assert.Equal(new System.DateTime(2024, 3, 4, 10, 0, 0), ((System.DateTime)text.Single()["RENVATECExecuteRecordStartTime"]).ToUniversalTime());
            Assert.Equal("2", (string)text.Single()["Note"]);
            JToken pie = browser.Get("CreateMachineUsingPieChartData", ("machineUID", "MAC_1"), From, To, ("workTime", "str24Hours"));
            // Precision 0 rounds the total of the slices to a whole number, so rounding within the
            // slices cannot fail the 100 percent check.
            Assert.Equal(100, pie.Sum(p => (double)p["Data"]), 0);
            JToken hours = browser.Get("CreateMachineStatusHours", ("machinesJson", Machines), From, To, ("workTime", "str24Hours"));
            // 105 minutes is 1.75 hours, compared to two decimals.
            Assert.Equal(1.75, (double)hours.Single(h => (string)h["Name"] == "CMM-01")["Data"], 2);
        }

        [Fact]
        public void RatesAndOeeComeFromTheLoginAndRunTimes()
        {
            var browser = LoggedIn();
            // CMM-02: 4 hours logged in of 24 a day (two days), 1.5 hours running.
            JToken rate = browser.Get("CreateMachineUsingRateChartData", ("machinesJson", Machines), From, To, ("workTime", "str24Hours"));
            JToken cmm2 = rate.Single(r => (string)r["Name"] == "CMM-02");
            // Data is login time over available time: 4 / 48 × 100 = 8.333. Data2 is run time: 1.5
            // / 48 × 100 = 3.125. xUnit's precision rounding goes to even at the midpoint, which
            // gives 8.33 and 3.12.
            Assert.Equal(8.33, (double)cmm2["Data"], 2);
            Assert.Equal(3.12, (double)cmm2["Data2"], 2);
            // There is one entry per machine in Machines, both for effectiveness and for OEE.
            Assert.Equal(2, browser.Get("CreateMachineUsingEffectiveChartData", ("machinesJson", Machines), From, To, ("workTime", "str24Hours")).Count());
            Assert.Equal(2, browser.Get("CreateMachinesOeeData", ("machinesJson", Machines), From, To).Count());
            JToken users = browser.Get("CreateUserRateChartData", ("usersJson", Users), From, To, ("workTimeUnit", "Hours"));
            // Values are joined with semicolons in the order of Users, admin then operator. Each
            // has 4 login hours, and they have 1.75 and 1.5 running hours.
            Assert.Equal("4;4", (string)users["DataList"]);
            Assert.Equal("1.75;1.5", (string)users["DataList1"]);
        }

        [Fact]
        public void TimelineAndOeeOfTheFactoryCoverItsMachinesOnceItsDataIsLoaded()
        {
            var browser = LoggedIn();
            // Loads the factory's machines into the session, and the timeline and factory OEE
            // below read those machines.
            browser.Get("RefreshFactoryData", ("factoryUID", "FAC_A"), ("isRefreshStatus", false));
            // CMM-01's day: powered down, the runs with their idle times and the probe crash, powered down again.
            JToken timeline = browser.Get("CreateMachineStatusTimeLineData", From, To);
            Assert.Equal(new[] { "CMM-01", "CMM-02", "CMM-03", "Gauge-01" }, timeline.Select(t => (string)t["Name"]).OrderBy(n => n));
            // CMM-01's states are joined with semicolons in time order, and the probe crash shows
            // as Exception between two busy spells.
            Assert.Equal("Powered down;Idle;Idle;Idle;Busy;Idle;Busy;Idle;Busy;Exception;Busy;Idle;Powered down", (string)timeline.Single(t => (string)t["Name"] == "CMM-01")["DataList1"]);
            Assert.Equal("48", (string)timeline.Single(t => (string)t["Name"] == "CMM-03")["DataList"]);
            // Availability is work time over 8 standard hours on each of the two working days.
            JToken cmm1 = browser.Get("CreateMachinesOeeData", ("machinesJson", "[]"), From, To).Single(o => (string)o["Name"] == "CMM-01");
            // Both values are whole percentages, compared exactly.
            Assert.Equal(new[] { 14.0, 93.0 }, new[] { (double)cmm1["Availablity"], (double)cmm1["Performance"] });
            JToken factory = browser.Get("CreateFactoryOeeData", ("factoryUid", "FAC_A"), From, To);
            Assert.Equal(new[] { 13.0, 92.0 }, new[] { (double)factory["Availablity"], (double)factory["Performance"] });
            // FAC_B reads 0 availability over the same window.
            Assert.Equal(0, (double)browser.Get("CreateFactoryOeeData", ("factoryUid", "FAC_B"), From, To)["Availablity"]);
        }

        [Fact]
        public void MeasurementAndCalibrationSearchesFindTheSeededReportsAndFiles()
        {
            var browser = LoggedIn();
            JToken reports = browser.Get("SearchMeasurementReport", ("machinesJson", Machines), From, To, ("displayCount", 10), ("pageIndex", 1),
                ("keyword", ""), ("isOutTolerance", false), ("isGetFromDB", true));
            Assert.Equal(new[] { "RPT_1", "RPT_2", "RPT_3" }, reports.Select(r => (string)r["UID"]).OrderBy(u => u));
            // Sorted descending by UID before the comparison, so the order the server returns is
            // not checked.
            Assert.Equal(new[] { "RPT_2", "RPT_1" }, browser.Get("SearchMeasurementReportByMachine", ("machineUID", "MAC_1"), From, To, ("isGetFromDB", true)).Select(r => (string)r["UID"]).OrderByDescending(u => u));
            // queryCount is passed as a string, and the two results are expected in this order.
            Assert.Equal(new[] { "RPT_3", "RPT_2" }, browser.Get("SearchMeasurementReportByCount", ("queryCount", "2")).Select(r => (string)r["UID"]));
            // One qualified and one out-of-tolerance report on CMM-01.
            JToken qualified = browser.Get("CreateMeasurementQualifiedChartData", ("machinesJson", Machines), From, To);
            // qualified[0] is expected to be CMM-01, with one qualified report in Data and one out
            // of tolerance in Data2.
            Assert.Equal(new[] { 1.0, 1.0 }, new[] { (double)qualified[0]["Data"], (double)qualified[0]["Data2"] });
            Assert.Equal("CLF_1", (string)browser.Get("SearchCalibrationResultsByCount", ("machineUid", "MAC_1"), ("queryCount", "5")).Single()["UID"]);
            JToken calibration = browser.Get("SearchCalibrationResultsByMachine", ("machineUid", "MAC_1"), ("startDate", "2024-03-01T00:00:00Z"), ("endDate", "2024-03-10T00:00:00Z"),
                ("displayCount", 10), ("pageIndex", 1), ("isGetFromDB", true));
            // The wider window holds two calibration results, returned with CLF_2 before CLF_1.
            Assert.Equal(new[] { "CLF_2", "CLF_1" }, calibration.Select(f => (string)f["UID"]));
        }

        [Fact]
        public void LogDataFiltersByKeywordAndNotificationsAreListed()
        {
            var browser = LoggedIn();
            // The keyword program matches a single log entry in the window, written by admin.
            JToken log = browser.Get("SearchLogData", ("usersJson", Users), From, To, ("displayCount", 10), ("pageIndex", 1), ("keyword", "program"), ("isGetFromDB", true));
            Assert.Equal("admin", (string)log.Single()["UserName"]);
            // days gives how far back notifications are listed, and NTF_1 must be among them.
            Assert.Contains(browser.Get("GetNotifications", ("days", 7)), n => (string)n["UID"] == "NTF_1");
        }

        [Fact]
        public void ExportsReturnTheTablesAndGetFileUrlStreamsTheFile()
        {
            var browser = LoggedIn();
            // The export endpoints answer with HTML table markup, so the text is searched for cell
            // contents.
            string usage = Browser.Text(browser.Send("api/Breeze/CreateMachineUsingDetailTextExcel?machineUID=MAC_1&startDate=2024-03-04T00:00:00Z&endDate=2024-03-06T00:00:00Z"));
            Assert.Contains("<td>Housing check</td>", usage);
            Assert.Contains("calibration.txt", Browser.Text(browser.Send("api/Breeze/CreateMachineCalibrationResultsExcel?machineUID=MAC_1&startDate=2024-03-01T00:00:00Z&endDate=2024-03-10T00:00:00Z")));
            // Users is escaped because its JSON holds braces and quotes that cannot go raw into a
            // query string.
            Assert.Contains("Edit program Housing check", Browser.Text(browser.Send("api/Breeze/LogDataToExcel?usersJson=" + System.Uri.EscapeDataString(Users) + "&startDate=2024-03-04T00:00:00Z&endDate=2024-03-06T00:00:00Z&keyword=")));
            // The completed workflow's steps, as they stood when it ended, read in a session that has not listed it.
            Assert.Equal(new[] { "Review" }, browser.Get("GetWorkflowSteps", ("workflowUid", "WF_HousingA_Release"), ("isCompletedWorkflow", true), ("isAllowEdit", false)).Select(s => (string)s["Name"]));
            // The completed workflow runs from its creation to its end (UTC, as the start date's offset says).
            Assert.Contains("<td>Release</td><td>Review and release</td><td>admin</td><td>Product revision</td><td>Housing assembly A</td><td>2024-11-18 08:00</td><td>2024-11-20 10:00</td>",
                Browser.Text(browser.Send("api/Breeze/CreateCompletedWorkflowsExcel?workflowName=*&startDate=2020-01-01T00:00:00%2B00:00&endDate=2030-01-01T00:00:00%2B00:00")));
            // GetFileUrl streams the stored file body itself, where isReport true selects the
            // report RPT_1 and false the calibration result CLR_1.
            Assert.Equal("Report SN001: 12 dimensions in tolerance\n", Browser.Text(browser.Send("api/Breeze/GetFileUrl?modelUid=RPT_1&isReport=true")));
            Assert.Equal("Calibration result: passed\n", Browser.Text(browser.Send("api/Breeze/GetFileUrl?modelUid=CLR_1&isReport=false")));
        }

        [Fact]
        public void ARangeWithoutRecordsGivesEmptyResults()
        {
            var browser = LoggedIn();
            (string, object) from = ("startDate", "2023-01-02T00:00:00Z"), to = ("endDate", "2023-01-03T00:00:00Z");
            // A window with no seeded records, for which the list endpoints return empty arrays.
            Assert.Empty(browser.Get("CreateMachineUsingDetailChartData", ("machineUID", "MAC_1"), from, to));
            Assert.Empty(browser.Get("CreateMachineUsingDetailTextData", ("machineUID", "MAC_1"), from, to, ("displayCount", 10), ("pageIndex", 1), ("isGetFromDB", true)));
            Assert.Empty(browser.Get("SearchMeasurementReportByMachine", ("machineUID", "MAC_1"), from, to, ("isGetFromDB", true)));
            // The hours chart still returns a row for each machine, with Data 0.
            Assert.Equal(0, (double)browser.Get("CreateMachineStatusHours", ("machinesJson", Machines), from, to, ("workTime", "str24Hours"))[0]["Data"]);
            // The dashboard's filters are relative to today; the seeded records are older.
            Assert.Empty(browser.Get("CreateDevicePerformanceDataForFactories", ("dateFilter", "thisMonth")));
            // Every factory is still listed, each with an empty RENVATECReportDatas list.
            Assert.All(browser.Get("CreateFactoriesDashboardReportData", ("dateFilter", "thisMonth")), f => Assert.Empty(f["RENVATECReportDatas"]));
        }
    }
}
