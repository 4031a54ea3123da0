// Stand-in for the Q-DAS web service: its operations over the data file's parts (K-fields as
// attributes K1001, K1997...), characteristics (K2001, K2002, K2101 nominal, K2110 lower and
// K2111 upper limit) and values (in measuring order). Sessions, queries and filters are handles;
// a query run loads parts and characteristics into the session, which is then evaluated.
// Every operation returns 0 on success, else one of the error codes below. The licence
// operations always refuse.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security;
using System.Text;
using System.Xml.Linq;

namespace QDASServerStandIn
{
    class Part { public int Key; public XElement Data; public List<Char> Chars; }
    class Char { public int Key; public XElement Data; public List<double> Values; public double? Nominal, Lower, Upper; }
    class Filter { public int Type, Key, Operator; public string Value; }
    class Query { public List<Filter> Filters = new List<Filter>(); public List<Part> Found; public int Next; public int[] Fields; }
    class Loaded { public Part Part; public List<KeyValuePair<Char, double[]>> Chars; }

    class Session
    {
        public Dictionary<int, Query> Queries = new Dictionary<int, Query>();
        public Dictionary<int, Filter> Filters = new Dictionary<int, Filter>();
        public List<Loaded> Loaded = new List<Loaded>();
        public bool Evaluated;
    }

    class Service
    {
        public const int Ok = 0, BadLogin = 1, BadSession = 2, BadHandle = 3, NoData = 4, BadArgument = 5, NotEvaluated = 6, LicenceRefused = 7;

        /// <summary>Filter types and operators: a part filter (K-field equals a value) and the last n values.</summary>
        const int PartFilter = 1, ValueFilter = 3, Equal = 1, LastValues = 129;

        public readonly List<Part> Parts;
        readonly Dictionary<string, string> users;
        readonly Dictionary<int, Session> sessions = new Dictionary<int, Session>();
        int nextHandle = 1;

        public Service(XElement data)
        {
            users = data.Elements("User").ToDictionary(u => (string)u.Attribute("Name"), u => (string)u.Attribute("Password"));
            Parts = data.Elements("Part").Select(p => new Part
            {
                Key = (int)p.Attribute("Key"),
                Data = p,
                Chars = p.Elements("Char").Select(c => new Char
                {
                    Key = (int)c.Attribute("Key"),
                    Data = c,
                    Values = c.Value.Split((char[])null, StringSplitOptions.RemoveEmptyEntries).Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToList(),
                    Nominal = (double?)c.Attribute("K2101"),
                    Lower = (double?)c.Attribute("K2110"),
                    Upper = (double?)c.Attribute("K2111")
                }).ToList()
            }).OrderBy(p => p.Key).ToList();
        }

        static int Int(Dictionary<string, string> a, string name) => int.Parse(a[name], CultureInfo.InvariantCulture);

        /// <summary>Each operation's out arguments in the contract's order, with the values sent when it fails.</summary>
        static readonly Dictionary<string, object[]> OutArguments = new Dictionary<string, object[]>
        {
            { "WebConnectExt", new object[] { "Handle", 0 } }, { "CreateQuery", new object[] { "QueryHandle", 0 } },
            { "CreateFilter", new object[] { "FilterHandle", 0 } }, { "GetFirstPartQuery", new object[] { "PartData", "" } },
            { "GetNextPartQuery", new object[] { "PartData", "" } }, { "GetGlobalInfo", new object[] { "Value", 0 } },
            { "GetCharInfo", new object[] { "Value", "" } }, { "GetGraphicExt", new object[] { "GraphicStr", "" } },
            { "ProductLicenceFreeCount", new object[] { "FreeCount", 0, "TotalCount", 0 } },
            { "GetStatResultEx", new object[] { "StatResult", "", "Text1", "", "Text2", "", "Text3", "", "Text4", "", "Status", 0, "Number1", 0.0, "Number2", 0.0, "Number3", 0.0, "Number4", 0.0, "Number5", 0.0 } }
        };

        /// <summary>Runs the operation; fills outs with its out arguments in order and returns its result code.</summary>
        public int Call(string op, Dictionary<string, string> a, List<KeyValuePair<string, object>> outs)
        {
            var values = new Dictionary<string, object>();
            object[] declared = OutArguments.TryGetValue(op, out declared) ? declared : new object[0];
            int result = Run(op, a, (name, value) => values[name] = value);
            for (int i = 0; i < declared.Length; i += 2)
                outs.Add(new KeyValuePair<string, object>((string)declared[i], values.TryGetValue((string)declared[i], out object v) ? v : declared[i + 1]));
            return result;
        }

        int Run(string op, Dictionary<string, string> a, Action<string, object> output)
        {
            switch (op)
            {
                case "OccupyProductLicence":
                case "ReleaseProductLicence":
                    return LicenceRefused;
                case "ProductLicenceFreeCount":
                    return LicenceRefused;
                case "WebConnectExt":
                    a.TryGetValue("UserPwd", out string given);
                    bool known = a.TryGetValue("UserID", out string user) && users.TryGetValue(user ?? "", out string password) && password == given;
                    int handle = known ? nextHandle++ : 0;
                    if (known) sessions[handle] = new Session();
                    output("Handle", handle);
                    return known ? Ok : BadLogin;
            }
            Session s;
            if (!a.ContainsKey("Handle") || !sessions.TryGetValue(Int(a, "Handle"), out s))
                return BadSession;
            Query q = null;
            if (a.ContainsKey("QueryHandle") && op != "CreateQuery" && !s.Queries.TryGetValue(Int(a, "QueryHandle"), out q)) return BadHandle;
            switch (op)
            {
                case "WebDisconnect":
                    sessions.Remove(Int(a, "Handle"));
                    return Ok;
                case "CreateQuery":
                    s.Queries[nextHandle] = new Query();
                    output("QueryHandle", nextHandle++);
                    return Ok;
                case "FreeQuery":
                    s.Queries.Remove(Int(a, "QueryHandle"));
                    return Ok;
                case "CreateFilter":
                    var f = new Filter { Type = Int(a, "FilterType"), Key = Int(a, "Key"), Value = a["Value"], Operator = Int(a, "Operator") };
                    bool valid = f.Type == PartFilter && f.Operator == Equal || f.Type == ValueFilter && f.Operator == LastValues && int.TryParse(f.Value, out int _);
                    if (valid) s.Filters[nextHandle] = f;
                    output("FilterHandle", valid ? nextHandle++ : 0);
                    return valid ? Ok : BadArgument;
                case "FreeFilter":
                    return s.Filters.Remove(Int(a, "FilterHandle")) ? Ok : BadHandle;
                case "AddFilterToQuery":
                    if (!s.Filters.TryGetValue(Int(a, "FilterHandle"), out Filter filter)) return BadHandle;
                    q.Filters.Add(filter);
                    return Ok;
                case "GetFirstPartQuery":
                    q.Fields = XElement.Parse(a["FieldList"]).Elements("Field").Select(e => (int)e.Attribute("key")).ToArray();
                    q.Found = Parts.Where(p => Matches(q, p)).ToList();
                    q.Next = 0;
                    return NextPart(q, output);
                case "GetNextPartQuery":
                    return q.Found == null ? BadHandle : NextPart(q, output);
                case "ExecuteQuery":
                    return Execute(s, q, a["View"], false, false);
                case "ExecuteQuery_Ext":
                    return Execute(s, q, a["View"], bool.Parse(a["ErrorCheckOnly"]), bool.Parse(a["Calculate"]));
                case "EvaluateAllChars":
                    s.Evaluated = s.Loaded.Count > 0;
                    return s.Evaluated ? Ok : NoData;
                case "GetGlobalInfo":
                    int index = Int(a, "Index"), key = Int(a, "Key");
                    var parts = index == 0 ? s.Loaded : s.Loaded.Skip(index - 1).Take(1).ToList();
                    int? value = Int(a, "InfoType") != 1 ? (int?)null : key == 5 ? s.Loaded.Count : key == 6 ? parts.Sum(l => l.Chars.Count) : (int?)null;
                    output("Value", value ?? 0);
                    return value.HasValue ? Ok : BadArgument;
                case "GetCharInfo":
                    var c = Find(s, Int(a, "PartIndex"), Int(a, "CharIndex"));
                    int k = Int(a, "Key");
                    string info = c == null ? null : k == 1000 ? c.Item1.Part.Key.ToString() : k == 2000 ? c.Item2.Key.ToString()
                        : (string)(k < 2000 ? c.Item1.Part.Data : c.Item2.Data).Attribute("K" + k);
                    output("Value", info ?? "");
                    return c == null ? NoData : info == null ? BadArgument : Ok;
                case "GetStatResultEx":
                    return StatResult(s, a, output);
                case "GetGraphicExt":
                    var g = Find(s, Int(a, "PartIndex"), Int(a, "CharIndex"));
                    string image = g == null ? null : Charts.Render(Int(a, "GraphicId"), g.Item1.Part, g.Item2, g.Item3, Int(a, "Width"), Int(a, "Height"), Int(a, "OutputFormat"));
                    output("GraphicStr", image ?? "");
                    return g == null ? NoData : image == null ? BadArgument : Ok;
            }
            throw new InvalidOperationException("The service has no operation '" + op + "'.");
        }

        static bool Matches(Query q, Part p) =>
            q.Filters.Where(f => f.Type == PartFilter).All(f => string.Equals((string)p.Data.Attribute("K" + f.Key), f.Value, StringComparison.OrdinalIgnoreCase));

        /// <summary>The next found part as &lt;Part&gt;&lt;KFieldList key="part key"&gt; with a Field per asked key.</summary>
        static int NextPart(Query q, Action<string, object> output)
        {
            if (q.Next >= q.Found.Count) return NoData;
            Part p = q.Found[q.Next++];
            var fields = q.Fields.Select(k => new XElement("Field", new XAttribute("key", k), new XAttribute("value", (string)p.Data.Attribute("K" + k) ?? "")));
            output("PartData", new XElement("Part", new XElement("KFieldList", new XAttribute("key", p.Key), fields)).ToString(SaveOptions.DisableFormatting));
            return Ok;
        }

        /// <summary>
        /// Loads the view's parts (those the query's part filters let through) with the listed
        /// characteristics, or all of a part's when none is listed, each with its values cut to the
        /// value filters' last n (n of 0 or less keeps all). An error check only tries the load.
        /// </summary>
        int Execute(Session s, Query q, string view, bool errorCheckOnly, bool calculate)
        {
            XElement list;
            try { list = XElement.Parse(view); } catch (System.Xml.XmlException) { return BadArgument; }
            var loaded = new List<Loaded>();
            foreach (XElement pe in list.Elements("Part"))
            {
                Part p = Parts.FirstOrDefault(x => x.Key == (int)pe.Attribute("key"));
                if (p == null || !Matches(q, p)) continue;
                var keys = pe.Elements("Char").Select(ce => (int)ce.Attribute("key")).ToList();
                var chars = p.Chars.Where(c => keys.Count == 0 || keys.Contains(c.Key)).Select(c =>
                {
                    IEnumerable<double> values = c.Values;
                    foreach (Filter f in q.Filters.Where(f => f.Type == ValueFilter && int.Parse(f.Value) > 0))
                        values = values.Skip(Math.Max(0, values.Count() - int.Parse(f.Value)));
                    return new KeyValuePair<Char, double[]>(c, values.ToArray());
                }).ToList();
                if (chars.Count > 0) loaded.Add(new Loaded { Part = p, Chars = chars });
            }
            if (loaded.Count == 0) return NoData;
            if (errorCheckOnly) return Ok;
            s.Loaded = loaded;
            s.Evaluated = calculate;
            return Ok;
        }

        /// <summary>The loaded part and characteristic at the 1-based indexes, with the loaded values.</summary>
        static Tuple<Loaded, Char, double[]> Find(Session s, int partIndex, int charIndex)
        {
            if (partIndex < 1 || partIndex > s.Loaded.Count) return null;
            Loaded l = s.Loaded[partIndex - 1];
            return charIndex < 1 || charIndex > l.Chars.Count ? null : Tuple.Create(l, l.Chars[charIndex - 1].Key, l.Chars[charIndex - 1].Value);
        }

        /// <summary>
        /// Stat key 5520, the characteristic's status: Status holds the flags 4 (a value below the
        /// lower limit), 8 (above the upper limit) and 32 (Cpk below 1.33, from 2 values on);
        /// StatResult is "NOK" with 4 or 8, "Warning" with 32 alone, else "OK"; Text1-4 and
        /// Number1-4 hold the mean, standard deviation, Cp and Cpk, Number5 the count. Needs an
        /// evaluated session.
        /// </summary>
        static int StatResult(Session s, Dictionary<string, string> a, Action<string, object> output)
        {
            var c = Find(s, Int(a, "PartIndex"), Int(a, "CharIndex"));
            Stats st = c == null ? null : new Stats(c.Item2, c.Item3);
            bool known = Int(a, "StatKey") == 5520;
            int flags = st == null ? 0 : (st.Below > 0 ? 4 : 0) | (st.Above > 0 ? 8 : 0) | (st.N >= 2 && st.Cpk < 1.33 ? 32 : 0);
            double[] numbers = st == null ? new double[5] : new[] { st.Mean, st.Sd, st.Cp, st.Cpk, st.N };
            output("StatResult", st == null || !known ? "" : (flags & 12) != 0 ? "NOK" : flags != 0 ? "Warning" : "OK");
            for (int i = 0; i < 4; i++) output("Text" + (i + 1), Stats.Format(numbers[i]));
            output("Status", flags);
            for (int i = 0; i < 5; i++) output("Number" + (i + 1), numbers[i]);
            return !s.Evaluated ? NotEvaluated : st == null ? NoData : !known ? BadArgument : Ok;
        }

        /// <summary>main.html: the parts with their characteristics and status over all values.</summary>
        public string PartsPage()
        {
            var html = new StringBuilder("<html><head><title>Q-DAS web</title></head><body><h1>Parts</h1>");
            foreach (Part p in Parts)
            {
                html.Append("<h2>" + SecurityElement.Escape((string)p.Data.Attribute("K1001") + " " + (string)p.Data.Attribute("K1002")) + "</h2><table border='1'><tr><th>Characteristic</th><th>n</th><th>Mean</th><th>Cpk</th></tr>");
                foreach (Char c in p.Chars)
                {
                    var st = new Stats(c, c.Values.ToArray());
                    html.Append("<tr><td>" + SecurityElement.Escape((string)c.Data.Attribute("K2002")) + "</td><td>" + st.N + "</td><td>" + Stats.Format(st.Mean) + "</td><td>" + Stats.Format(st.Cpk) + "</td></tr>");
                }
                html.Append("</table>");
            }
            return html.Append("</body></html>").ToString();
        }
    }
}
