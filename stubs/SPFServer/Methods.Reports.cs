// Stand-in for the SPF server: the RENVATEC server methods for reports, computed from the store.
// Records, related by the names RENVATECDao writes them with: a machine's and a user's login
// records (RENVATECLoginRecordMachine, RENVATECLoginRecordUser, the record at End1); below a login its runs (RENVATECLoginRecordExecuteRecord), using records
// (RENVATECLoginUsingRecords) and faults (RENVATECLoginRecordException); below a run its program
// (RENVATECExecuteProgram), faults (RENVATECExecuteException), idle periods
// (RENVATECExecuteIdleRecords) and reports (RENVATECExecuteReport). A machine's calibration
// records (RENVATECMachineCalibrationRecords) hold their result files (SPFFileComposition); its
// status (RENVATECLinkedInMachine, the machine at End2). Utilizations are computed per day from the login records.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;

namespace SPFServerStandIn
{
    static partial class Methods
    {
        static readonly Dictionary<string, Action<Ctx>> ReportHandlers = new Dictionary<string, Action<Ctx>>(StringComparer.OrdinalIgnoreCase)
        {
            ["RENVATECGetMachineUsingReportData"] = MachinesUsingReportData,
            ["RENVATECGetMachinesUsingReportData"] = MachinesUsingReportData,
            ["RENVATECGetUsersReportData"] = c => TreeContainer(c, ByUIDs(c, "UserUID").Select(u => new TreeNode
                { Obj = u, Children = Logins(c.S, u, "RENVATECLoginRecordUser", From(c), To(c)).Select(l => LoginNode(c.S, l)).ToList() }).ToList()),
            ["RENVATECGetMachinesUtilization"] = c => TreeContainer(c, ByUIDs(c, "MachineUID").Select(m => UtilizationNode(c.S, m, "RENVATECLoginRecordMachine", From(c), To(c), true)).ToList()),
            ["RENVATECGetUsersUtilization"] = c => TreeContainer(c, ByUIDs(c, "UserUID").Select(u => UtilizationNode(c.S, u, "RENVATECLoginRecordUser", From(c), To(c), false)).ToList()),
            ["RENVATECGetMachinesUtilizationForFactories"] = c => FactoriesUtilization(c, true),
            ["RENVATECGetUsersUtilizationForFactories"] = c => FactoriesUtilization(c, false),
            ["RENVATECGetMachineStatusDataForFactories"] = c => TreeContainer(c, c.S.Live.Where(o => o.ClassDef == "SPFPlant").Select(f => new TreeNode
            {
                Obj = f,
                Children = Machines(FactoryTree(c.S, f)).Distinct().Select(m => new TreeNode
                    { Obj = m, Children = Related(c.S, m, "RENVATECLinkedInMachine", false).Select(l => new TreeNode { Obj = l }).ToList() }).ToList()
            }).ToList()),
            ["RENVATECWebGetReportData"] = c => c.Container(Sorted(c, Reports(c.S, ByUIDs(c, "MachineUID")).Where(r => InRange(r, From(c), To(c))))),
            ["RENVATECWebGetReportDataCount"] = ReportDataCount,
            ["RENVATECWebGetReportDataPerDay"] = ReportDataPerDay,
            ["RENVATECWebGetFactoriesReportDataPerDay"] = FactoriesReportDataPerDay,
            ["RENVATECGetCalibrationResult"] = c => c.Container(Sorted(c, (c.S.ByUID(c.Text("MachineUID")) is SpfObject m ? CalibrationRecords(c.S, m) : new List<SpfObject>())
                .SelectMany(r => Related(c.S, r, "SPFFileComposition", false)).Where(f => InRange(f, From(c), To(c))))),
            ["RENVATECGetActivities"] = Activities,
        };

        const string SpfDate = "yyyy/MM/dd-HH:mm:ss:fff";
        static string From(Ctx c) => c.Text("StartDate") ?? "";
        static string To(Ctx c) => c.Text("EndDate") ?? Store.EndOfTime;
        static DateTime Date(string s) => DateTime.ParseExact(s, SpfDate, CultureInfo.InvariantCulture);
        static string DateText(DateTime d) => d.ToString(SpfDate, CultureInfo.InvariantCulture);
        static bool InRange(SpfObject o, string from, string to) =>
            string.CompareOrdinal(o.Get("IObject", "CreationDate"), from) >= 0 && string.CompareOrdinal(o.Get("IObject", "CreationDate"), to) <= 0;

        /// <summary>The live objects the elements of that name list by UID; unknown UIDs add nothing.</summary>
        static List<SpfObject> ByUIDs(Ctx c, string element) => c.Texts(element).Select(c.S.ByUID).Where(o => o != null).ToList();

        /// <summary>A record's start and end (an open end: none) by the properties ending in StartTime and EndTime.</summary>
        static string Start(SpfObject o) => o.Ifaces.Values.SelectMany(p => p).FirstOrDefault(p => p.Key.EndsWith("StartTime")).Value ?? "";
        static string End(SpfObject o) => o.Ifaces.Values.SelectMany(p => p).FirstOrDefault(p => p.Key.EndsWith("EndTime")).Value ?? "";
        static bool Overlaps(SpfObject o, string from, string to) =>
            string.CompareOrdinal(Start(o), to) < 0 && (End(o) == "" || string.CompareOrdinal(End(o), from) > 0);

        static List<SpfObject> Logins(Store s, SpfObject owner, string relDef, string from, string to) =>
            Related(s, owner, relDef, false).Where(l => Overlaps(l, from, to)).OrderBy(Start).ToList();

        static TreeNode Leaf(SpfObject o) => new TreeNode { Obj = o };

        static TreeNode ExecuteNode(Store s, SpfObject run, bool withProgram) => new TreeNode
        {
            Obj = run,
            Children = (withProgram ? Related(s, run, "RENVATECExecuteProgram", true) : new List<SpfObject>())
                .Concat(Related(s, run, "RENVATECExecuteException", true)).Concat(Related(s, run, "RENVATECExecuteIdleRecords", true)).Select(Leaf).ToList()
        };

        static TreeNode LoginNode(Store s, SpfObject login) => new TreeNode
        {
            Obj = login,
            Children = Related(s, login, "RENVATECLoginRecordExecuteRecord", true).Select(r => ExecuteNode(s, r, false))
                .Concat(Related(s, login, "RENVATECLoginRecordException", true).Concat(Related(s, login, "RENVATECLoginUsingRecords", true)).Select(Leaf)).ToList()
        };

        /// <summary>
        /// RENVATECGetMachine(s)UsingReportData: a node per machine MachineUID names, below it its
        /// runs (ClassDefUID RENVATECExecuteRecord, with program and faults) or its login records
        /// (with their runs, faults, idle and using records) overlapping StartDate..EndDate.
        /// </summary>
        static void MachinesUsingReportData(Ctx c)
        {
            bool runs = c.Text("ClassDefUID") == "RENVATECExecuteRecord";
            TreeContainer(c, ByUIDs(c, "MachineUID").Where(m => m.ClassDef == "RENVATECMachine").Select(m =>
            {
                var logins = Related(c.S, m, "RENVATECLoginRecordMachine", false);
                return new TreeNode
                {
                    Obj = m,
                    Children = runs
                        ? logins.SelectMany(l => Related(c.S, l, "RENVATECLoginRecordExecuteRecord", true)).Where(r => Overlaps(r, From(c), To(c)))
                            .OrderBy(Start).Select(r => ExecuteNode(c.S, r, true)).ToList()
                        : logins.Where(l => Overlaps(l, From(c), To(c))).OrderBy(Start).Select(l => LoginNode(c.S, l)).ToList()
                };
            }).ToList());
        }

        /// <summary>Seconds of the records overlapping [from, to), each clipped to it (an open end: to).</summary>
        static double Seconds(IEnumerable<SpfObject> records, DateTime from, DateTime to) => records.Sum(r =>
        {
            DateTime s = Date(Start(r)), e = End(r) == "" ? to : Date(End(r));
            return Math.Max(0, ((e < to ? e : to) - (s > from ? s : from)).TotalSeconds);
        });

        /// <summary>
        /// The owner with a utilization per day of [from, to) that has closed login records, their
        /// seconds clipped to the day; for a machine also its open (in progress) login records.
        /// </summary>
        static TreeNode UtilizationNode(Store s, SpfObject owner, string relDef, string from, string to, bool machine)
        {
            var node = new TreeNode { Obj = owner };
            var logins = Logins(s, owner, relDef, from, to);
            var closed = logins.Where(l => End(l) != "").ToList();
            if (closed.Count > 0 && from != "")
                for (DateTime day = Date(from).Date; day < Date(to); day = day.AddDays(1))
                {
                    DateTime d0 = day < Date(from) ? Date(from) : day, d1 = day.AddDays(1) < Date(to) ? day.AddDays(1) : Date(to);
                    double login = Seconds(closed, d0, d1);
                    if (login <= 0) continue;
                    var runs = closed.SelectMany(l => Related(s, l, "RENVATECLoginRecordExecuteRecord", true)).ToList();
                    double execute = Seconds(runs, d0, d1), usingTime = Seconds(closed.SelectMany(l => Related(s, l, "RENVATECLoginUsingRecords", true)), d0, d1);
                    var u = new SpfObject { ClassDef = machine ? "RENVATECUtilization" : "RENVATECUserUtilization" };
                    string id = owner.UID + "_" + day.ToString("yyyyMMdd");
                    foreach (var p in new[] { "OBID", "UID", "Name" }) u.Set("IObject", p, id);
                    u.Set("IObject", "TerminationDate", Store.EndOfTime);
                    u.Set("IObject", "CreationDate", DateText(day));
                    u.Set("IObject", "DomainUID", s.DomainOf(u.ClassDef));
                    string f(double v) => v.ToString(CultureInfo.InvariantCulture);
                    if (machine)
                    {
                        u.Set("IMMSUtilization", "TotalLoginTime", f(login));
                        u.Set("IMMSUtilization", "TotalExecutionTime", f(execute));
                        u.Set("IMMSUtilization", "TotalExceptionTime", f(Seconds(runs.SelectMany(r => Related(s, r, "RENVATECExecuteException", true))
                            .Concat(closed.SelectMany(l => Related(s, l, "RENVATECLoginRecordException", true))), d0, d1)));
                        u.Set("IMMSUtilization", "TotalExecuteExceptionTime", f(Seconds(runs.SelectMany(r => Related(s, r, "RENVATECExecuteException", true)), d0, d1)));
                        u.Set("IMMSUtilization", "TotalExecuteIdleTime", f(Seconds(runs.SelectMany(r => Related(s, r, "RENVATECExecuteIdleRecords", true)), d0, d1)));
                        u.Set("IMMSUtilization", "TotalUsingTime", f(usingTime));
                        u.Set("IMMSUtilization", "RENVATECUtilizationDateID", day.ToString("yyyyMMdd"));
                    }
                    else
                    {
                        u.Set("IMMSUserUtilization", "TotalUserLoginTime", f(login));
                        u.Set("IMMSUserUtilization", "TotalUserExecuteTime", f(execute));
                        u.Set("IMMSUserUtilization", "TotalUserUsingTime", f(usingTime));
                        u.Set("IMMSUserUtilization", "RENVATECUserUtilizationDateID", day.ToString("yyyyMMdd"));
                    }
                    node.Children.Add(Leaf(u));
                }
            if (machine) node.Children.AddRange(logins.Where(l => End(l) == "").Select(l => LoginNode(s, l)));
            return node;
        }

        /// <summary>
        /// ...UtilizationForFactories: StartDate (yyyyMMdd) and ReportDays whole days; for machines
        /// each factory with its machines and their utilizations, for users each user.
        /// </summary>
        static void FactoriesUtilization(Ctx c, bool machines)
        {
            if (!DateTime.TryParseExact(c.Text("StartDate") ?? "", "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var start)) start = DateTime.UtcNow.Date;
            int.TryParse(c.Text("ReportDays"), out int days);
            string from = DateText(start), to = DateText(start.AddDays(Math.Max(days, 0)));
            if (machines)
                TreeContainer(c, c.S.Live.Where(o => o.ClassDef == "SPFPlant").Select(f => new TreeNode
                {
                    Obj = f,
                    Children = Machines(FactoryTree(c.S, f)).Distinct().Select(m => UtilizationNode(c.S, m, "RENVATECLoginRecordMachine", from, to, true)).ToList()
                }).ToList());
            else
                TreeContainer(c, c.S.Live.Where(o => o.ClassDef == "SPFLoginUser").Select(u => UtilizationNode(c.S, u, "RENVATECLoginRecordUser", from, to, false)).ToList());
        }

        /// <summary>The machine a run's login belongs to.</summary>
        static SpfObject MachineOfRun(Store s, SpfObject run) =>
            Related(s, run, "RENVATECLoginRecordExecuteRecord", false).SelectMany(l => Related(s, l, "RENVATECLoginRecordMachine", true)).FirstOrDefault();

        /// <summary>The reports of the machines' runs (all machines' with none given).</summary>
        static IEnumerable<SpfObject> Reports(Store s, List<SpfObject> machines) =>
            s.Live.Where(o => o.ClassDef == "RENVATECReport").Where(r => machines == null ||
                Related(s, r, "RENVATECExecuteReport", false).Any(run => machines.Contains(MachineOfRun(s, run))));

        static List<SpfObject> CalibrationRecords(Store s, SpfObject machine) =>
            machine == null ? s.Live.Where(o => o.ClassDef == "RENVATECCalibrationRecord").ToList() : Related(s, machine, "RENVATECMachineCalibrationRecords", true);

        /// <summary>Sorted by the property SortProperty names, descending with SortOrder DES.</summary>
        static IEnumerable<SpfObject> Sorted(Ctx c, IEnumerable<SpfObject> objects)
        {
            string prop = c.Text("SortProperty") ?? "CreationDate";
            return c.Text("SortOrder") == "DES" ? objects.OrderByDescending(o => o.Prop(prop), StringComparer.Ordinal) : objects.OrderBy(o => o.Prop(prop), StringComparer.Ordinal);
        }

        /// <summary>The first QueryCount reports, or with IsCalibration the calibration records of MachineUID (all with none).</summary>
        static void ReportDataCount(Ctx c)
        {
            int.TryParse(c.Text("QueryCount"), out int count);
            var machine = c.Text("MachineUID") == null ? null : c.S.ByUID(c.Text("MachineUID"));
            var items = c.Text("IsCalibration") == "True"
                ? (c.Text("MachineUID") != null && machine == null ? new List<SpfObject>() : CalibrationRecords(c.S, machine))
                : Reports(c.S, machine == null ? null : new List<SpfObject> { machine });
            c.Container(Sorted(c, items).Take(Math.Max(count, 0)));
        }

        static string Unit(SpfObject report, string dateTimeUnit) =>
            (report.Get("IObject", "CreationDate") ?? "").Substring(0, dateTimeUnit == "Month" ? 7 : 10);

        /// <summary>Reports/Report[@DateTimeUnit]/File[@Name]: the reports created in the range per day (or Month).</summary>
        static void ReportDataPerDay(Ctx c)
        {
            var reports = c.Add("Reports");
            foreach (var g in Reports(c.S, null).Where(r => InRange(r, From(c), To(c))).GroupBy(r => Unit(r, c.Text("DateTimeUnit"))).OrderBy(g => g.Key))
            {
                var unit = c.Add("Report", null, reports);
                unit.SetAttribute("DateTimeUnit", g.Key);
                foreach (var r in g) c.Add("File", null, unit).SetAttribute("Name", r.Get("IMMSReport", "RENVATECReportReportFile"));
            }
        }

        /// <summary>Reports/ReportUnit[@DateTimeUnit]/Factory[@Name, @UID]/Report[@Name]: as above, per factory.</summary>
        static void FactoriesReportDataPerDay(Ctx c)
        {
            var reports = c.Add("Reports");
            var factories = c.S.Live.Where(o => o.ClassDef == "SPFPlant").Select(f => new { F = f, M = Machines(FactoryTree(c.S, f)).ToList() }).ToList();
            foreach (var g in Reports(c.S, null).Where(r => InRange(r, From(c), To(c))).GroupBy(r => Unit(r, c.Text("DateTimeUnit"))).OrderBy(g => g.Key))
            {
                var unit = c.Add("ReportUnit", null, reports);
                unit.SetAttribute("DateTimeUnit", g.Key);
                foreach (var f in factories)
                {
                    var node = c.Add("Factory", null, unit);
                    node.SetAttribute("Name", f.F.Name);
                    node.SetAttribute("UID", f.F.UID);
                    foreach (var r in g.Where(r => Related(c.S, r, "RENVATECExecuteReport", false).Any(run => f.M.Contains(MachineOfRun(c.S, run)))))
                        c.Add("Report", null, node).SetAttribute("Name", r.Get("IMMSReport", "RENVATECReportReportFile"));
                }
            }
        }

        /// <summary>
        /// RENVATECActivities/RENVATECActivity[@USER, @OPERATION, @DATE]: the users' (all with none
        /// given) activities of the range whose operation holds the Keyword.
        /// </summary>
        static void Activities(Ctx c)
        {
            var users = ByUIDs(c, "UserUID").Select(u => u.UID).ToList();
            var list = c.Add("RENVATECActivities");
            foreach (var a in c.S.Live.Where(o => o.ClassDef == "RENVATECActivity").OrderBy(o => o.Prop("RENVATECActivityDate")))
            {
                string date = a.Prop("RENVATECActivityDate") ?? "", op = a.Prop("RENVATECActivityOperation") ?? "";
                if (string.CompareOrdinal(date, From(c)) < 0 || string.CompareOrdinal(date, To(c)) > 0) continue;
                if (c.Texts("UserUID").Any() && !users.Contains(a.Prop("RENVATECActivityUser"))) continue;
                if (!string.IsNullOrEmpty(c.Text("Keyword")) && op.IndexOf(c.Text("Keyword"), StringComparison.OrdinalIgnoreCase) < 0) continue;
                var e = c.Add("RENVATECActivity", null, list);
                e.SetAttribute("USER", c.S.ByUID(a.Prop("RENVATECActivityUser"))?.Name ?? "");
                e.SetAttribute("OPERATION", op);
                e.SetAttribute("DATE", date);
            }
        }
    }
}
