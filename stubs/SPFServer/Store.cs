// Stand-in for the SPF server: the in-memory store of objects, relationships, files and
// sessions, seeded from SeedData.xml. An object is a ClassDef name with one property map per
// interface, written on the wire as <ClassDef><Interface Prop="value" .../>...</ClassDef>;
// a relationship is an object of class "Rel" whose IRel holds DefUID, UID1 and UID2.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;

namespace SPFServerStandIn
{
    class SpfObject
    {
        public string ClassDef;
        public readonly Dictionary<string, Dictionary<string, string>> Ifaces = new Dictionary<string, Dictionary<string, string>>();

        public string Get(string iface, string prop) =>
            Ifaces.TryGetValue(iface, out var p) && p.TryGetValue(prop, out var v) ? v : null;

        public void Set(string iface, string prop, string value)
        {
            if (!Ifaces.TryGetValue(iface, out var p)) Ifaces[iface] = p = new Dictionary<string, string>();
            p[prop] = value;
        }

        /// <summary>Copies an object element's interfaces and property values onto this object.</summary>
        public void Merge(XmlElement e, bool keepOBID)
        {
            foreach (XmlElement i in e.ChildNodes.OfType<XmlElement>())
            {
                if (!Ifaces.ContainsKey(i.Name)) Ifaces[i.Name] = new Dictionary<string, string>();
                foreach (XmlAttribute a in i.Attributes)
                    if (!(keepOBID && a.Name == "OBID")) Set(i.Name, a.Name, a.Value);
            }
        }

        /// <summary>A property's value on whichever interface carries it.</summary>
        public string Prop(string prop) =>
            Ifaces.Values.Where(p => p.ContainsKey(prop)).Select(p => p[prop]).FirstOrDefault();

        public string OBID => Get("IObject", "OBID");
        public string UID => Get("IObject", "UID");
        public string Name => Get("IObject", "Name") ?? "";
        public bool IsRel => ClassDef == "Rel";
        public bool Terminated => string.CompareOrdinal(Get("IObject", "TerminationDate") ?? Store.EndOfTime, Store.Now()) <= 0;
    }

    class Store
    {
        public const string EndOfTime = "9999/12/31-23:59:59:999";
        public readonly object Lock = new object();
        public readonly List<SpfObject> All = new List<SpfObject>();
        public readonly Dictionary<string, SpfObject> ByOBID = new Dictionary<string, SpfObject>();
        public readonly Dictionary<string, string> ClassDomains = new Dictionary<string, string>();
        public readonly Dictionary<string, string> PropertyTypes = new Dictionary<string, string>();
        /// <summary>Files in 011's compressed format: by file object OBID, and uploads by file name.</summary>
        public readonly Dictionary<string, byte[]> Files = new Dictionary<string, byte[]>();
        public readonly Dictionary<string, byte[]> Uploads = new Dictionary<string, byte[]>(StringComparer.OrdinalIgnoreCase);
        public readonly Dictionary<string, string> Sessions = new Dictionary<string, string>();
        public readonly Dictionary<string, string> ResetCodes = new Dictionary<string, string>();
        /// <summary>Each user's default configuration (LoadConfigRoleSelectionData): the OBIDs of its query and create items.</summary>
        public readonly Dictionary<string, (string Query, string Create)> DefaultConfigs = new Dictionary<string, (string Query, string Create)>();
        public string DefaultDomain = "RENVATECCore";
        int mintNextOBID;

        public static string Now() => DateTime.UtcNow.ToString("yyyy/MM/dd-HH:mm:ss:fff", CultureInfo.InvariantCulture);
        public string NewOBID() => "OB" + (++mintNextOBID).ToString("D5");

        public static Store Load(string path)
        {
            var store = new Store();
            var doc = new XmlDocument();
            doc.Load(path);
            var realizes = new Dictionary<string, string>();
            foreach (XmlElement e in doc.SelectNodes("/SPFServerData/ClassDefs/ClassDef"))
            {
                store.ClassDomains[e.GetAttribute("UID")] = e.GetAttribute("Domain");
                realizes[e.GetAttribute("UID")] = e.GetAttribute("Realizes");
            }
            var defaults = (XmlElement)doc.SelectSingleNode("/SPFServerData/ClassDefs");
            if (defaults != null && defaults.HasAttribute("Default")) store.DefaultDomain = defaults.GetAttribute("Default");
            foreach (XmlElement e in doc.SelectNodes("/SPFServerData/PropertyTypes/Property"))
                store.PropertyTypes[e.GetAttribute("UID")] = e.GetAttribute("Type");
            foreach (XmlElement e in doc.SelectNodes("/SPFServerData/Objects/*"))
            {
                var obj = store.FromXml(e);
                store.Add(obj);
                // Seed-only attributes: a user's password, stored as its hash, and a file's text.
                if (e.HasAttribute("Password"))
                    obj.Set("ISPFLoginUser", "SPFPassword", SPF.Utilities.SecurityUtilities.CreateHashFromPassword(e.GetAttribute("Password")));
                if (e.HasAttribute("Content"))
                    store.Files[obj.OBID] = Compress(obj.Prop("SPFLocalFileName") ?? obj.Name, System.Text.Encoding.UTF8.GetBytes(e.GetAttribute("Content")));
            }
            foreach (var rel in store.All.Where(o => o.IsRel).ToList()) store.ResolveEnds(rel);
            // The schema the client reads in domain SCHEMA: a ClassDef per class, realizing (as
            // required) the interfaces its Realizes list and its seeded objects name.
            store.ClassDomains["ClassDef"] = store.ClassDomains["InterfaceDef"] = "SCHEMA";
            foreach (var cls in realizes.Keys)
            {
                var classDef = store.NewObject("ClassDef", cls, "IClassDef");
                var ifaces = realizes[cls].Split(new[] { ',', ' ' }, StringSplitOptions.RemoveEmptyEntries)
                    .Concat(store.All.Where(o => o.ClassDef == cls).SelectMany(o => o.Ifaces.Keys)).Distinct().ToList();
                foreach (var i in ifaces)
                {
                    var idef = store.All.FirstOrDefault(o => o.ClassDef == "InterfaceDef" && o.UID == i) ?? store.NewObject("InterfaceDef", i, "IInterfaceDef");
                    store.NewRel("Realizes", classDef, idef).Set("IRel", "IsRequired", "True");
                }
            }
            return store;
        }

        /// <summary>A new stored object of a class with the given UID and name, carrying the given interfaces.</summary>
        public SpfObject NewObject(string classDef, string uid, params string[] ifaces)
        {
            var obj = new SpfObject { ClassDef = classDef };
            obj.Set("IObject", "UID", uid ?? "");
            obj.Set("IObject", "Name", uid ?? "");
            foreach (var i in ifaces) obj.Ifaces[i] = new Dictionary<string, string>();
            Add(Complete(obj));
            return obj;
        }

        /// <summary>A new stored relationship of a definition from end1 to end2.</summary>
        public SpfObject NewRel(string defUID, SpfObject end1, SpfObject end2)
        {
            var rel = NewObject("Rel", null, "IRel");
            rel.Set("IRel", "DefUID", defUID);
            rel.Set("IRel", "UID1", end1.UID);
            rel.Set("IRel", "UID2", end2.UID);
            ResolveEnds(rel);
            return rel;
        }

        /// <summary>Reads an object element; identity and dates the element leaves out are filled in.</summary>
        public SpfObject FromXml(XmlElement e)
        {
            var obj = new SpfObject { ClassDef = e.Name };
            obj.Set("IObject", "UID", "");
            obj.Merge(e, false);
            return Complete(obj);
        }

        SpfObject Complete(SpfObject obj)
        {
            string now = Now();
            if (string.IsNullOrEmpty(obj.OBID)) obj.Set("IObject", "OBID", string.IsNullOrEmpty(obj.UID) ? NewOBID() : obj.UID);
            if (string.IsNullOrEmpty(obj.UID)) obj.Set("IObject", "UID", obj.OBID);
            foreach (var p in new[] { "CreationDate", "LastUpdatedDate" })
                if (string.IsNullOrEmpty(obj.Get("IObject", p))) obj.Set("IObject", p, now);
            if (string.IsNullOrEmpty(obj.Get("IObject", "TerminationDate"))) obj.Set("IObject", "TerminationDate", EndOfTime);
            if (string.IsNullOrEmpty(obj.Get("IObject", "DomainUID"))) obj.Set("IObject", "DomainUID", DomainOf(obj.ClassDef));
            if (obj.Get("IObject", "Name") == null) obj.Set("IObject", "Name", "");
            return obj;
        }

        public string DomainOf(string classDef) => ClassDomains.TryGetValue(classDef, out var d) ? d : DefaultDomain;

        /// <summary>Stores an object; an OBID already taken is replaced by a new one.</summary>
        public void Add(SpfObject obj)
        {
            if (ByOBID.ContainsKey(obj.OBID)) obj.Set("IObject", "OBID", NewOBID());
            All.Add(obj);
            ByOBID[obj.OBID] = obj;
        }

        public void Remove(SpfObject obj)
        {
            All.Remove(obj);
            ByOBID.Remove(obj.OBID);
            Files.Remove(obj.OBID);
        }

        /// <summary>Fills a relationship's OBID1/OBID2 from the objects its UID1/UID2 name; False if an end is missing.</summary>
        public bool ResolveEnds(SpfObject rel)
        {
            var end1 = ByUID(rel.Get("IRel", "UID1"));
            var end2 = ByUID(rel.Get("IRel", "UID2"));
            if (end1 == null || end2 == null) return false;
            rel.Set("IRel", "OBID1", end1.OBID);
            rel.Set("IRel", "OBID2", end2.OBID);
            return true;
        }

        public SpfObject ByUID(string uid) =>
            uid == null ? null : All.FirstOrDefault(o => o.UID == uid && !Ended(o));

        public SpfObject Find(string obid) => obid != null && ByOBID.TryGetValue(obid, out var o) ? o : null;

        public IEnumerable<SpfObject> Live => All.Where(o => !Ended(o));

        /// <summary>
        /// The date the request reads as of (its session's EffectivityDate when ApplyEffectivity is
        /// set), else null for now. The store keeps no history of values or of when seeded objects
        /// began, so as of a date only the objects ended before it are left out.
        /// </summary>
        public string EffectivityDate;

        public bool Ended(SpfObject o) => EffectivityDate == null ? o.Terminated
            : string.CompareOrdinal(o.Get("IObject", "TerminationDate") ?? EndOfTime, EffectivityDate) < 0;

        /// <summary>The live relationships of a definition at one end of an object (End1 when plus is true).</summary>
        public IEnumerable<SpfObject> RelsOf(SpfObject obj, string defUID, bool plus) =>
            Live.Where(r => r.IsRel && (defUID == null || r.Get("IRel", "DefUID") == defUID) && r.Get("IRel", plus ? "UID1" : "UID2") == obj.UID);

        public SpfObject OtherEnd(SpfObject rel, bool plus) => ByUID(rel.Get("IRel", plus ? "UID2" : "UID1"));

        /// <summary>
        /// Follows a relation path from the source objects: "+Def" (source at End1), "-Def" (source
        /// at End2), "Def_12"/"Def_21", a plain "Def" (End1), or an edge definition "EDG_..." whose
        /// IEdgeDef PathDefn lists such steps separated by commas. Returns the objects reached and
        /// the relationships walked.
        /// </summary>
        public void Expand(IEnumerable<SpfObject> sources, string relation, List<SpfObject> reached, List<SpfObject> rels)
        {
            string path = relation;
            if (relation.StartsWith("EDG_", StringComparison.Ordinal))
                path = ByUID(relation)?.Get("IEdgeDef", "PathDefn") ?? "";
            var current = sources.ToList();
            foreach (string raw in path.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string step = raw.Trim();
                bool plus = !step.StartsWith("-") && !step.EndsWith("_21");
                step = step.TrimStart('+', '-');
                if (step.EndsWith("_12") || step.EndsWith("_21")) step = step.Substring(0, step.Length - 3);
                var next = new List<SpfObject>();
                foreach (var src in current)
                    foreach (var rel in RelsOf(src, step, plus).ToList())
                    {
                        var other = OtherEnd(rel, plus);
                        if (other == null) continue;
                        if (!rels.Contains(rel)) rels.Add(rel);
                        if (!next.Contains(other)) next.Add(other);
                    }
                current = next;
            }
            foreach (var o in current) if (!reached.Contains(o)) reached.Add(o);
        }

        public XmlElement ToXml(XmlDocument doc, SpfObject obj)
        {
            var e = doc.CreateElement(obj.ClassDef);
            foreach (var iface in obj.Ifaces)
            {
                var i = (XmlElement)e.AppendChild(doc.CreateElement(iface.Key));
                foreach (var p in iface.Value)
                {
                    i.SetAttribute(p.Key, p.Value);
                    // An enum value (an entry's UID) comes with a value record that gives the entry's name.
                    string name = EnumEntryName(p.Key, p.Value);
                    if (name == null) continue;
                    var v = (XmlElement)i.AppendChild(doc.CreateElement(p.Key)).AppendChild(doc.CreateElement("V"));
                    v.SetAttribute("DisplayName", name);
                    v.SetAttribute("CreationDate", obj.Get("IObject", "CreationDate") ?? Now());
                    v.SetAttribute("CreationUser", "");
                }
            }
            return e;
        }

        /// <summary>Whether a property type (PropertyTypes) is an enum list: an IEnumListType object of that UID.</summary>
        public bool IsEnumList(string type) => !Methods.TypeUIDs.ContainsKey(type) && ByUID(type)?.Ifaces.ContainsKey("IEnumListType") == true;

        /// <summary>The name of the entry of the property's enum list (+Contains) whose UID is the value, else null.</summary>
        public string EnumEntryName(string prop, string value)
        {
            if (string.IsNullOrEmpty(value) || !PropertyTypes.TryGetValue(prop, out var type) || !IsEnumList(type)) return null;
            var entries = new List<SpfObject>();
            Expand(new[] { ByUID(type) }, "+Contains", entries, new List<SpfObject>());
            return entries.FirstOrDefault(o => o.UID == value)?.Name;
        }

        /// <summary>Compresses bytes into 011's compressed file format, through 011's own FileUtilities.</summary>
        public static byte[] Compress(string name, byte[] content)
        {
            string dir = Path.Combine(Path.GetTempPath(), "SPFServer-" + Guid.NewGuid());
            Directory.CreateDirectory(dir);
            try
            {
                string src = Path.Combine(dir, Path.GetFileName(name)), dest = src + ".gz";
                File.WriteAllBytes(src, content);
                SPF.Utilities.FileUtilities.CompressFile(src, dest);
                return File.ReadAllBytes(dest);
            }
            finally { Directory.Delete(dir, true); }
        }

        // ---- query criteria ----

        /// <summary>
        /// Whether a value meets a criterion: "BETWEEN(a AND b)", a comparison ("=", "==", "!=",
        /// "&lt;&gt;", "&gt;", "&lt;", "&gt;=", "&lt;=") followed by a value, or a pattern where
        /// "*" and "%" match any text. An empty criterion matches everything.
        /// </summary>
        public static bool Matches(string actual, string criterion, bool caseSensitive)
        {
            actual = actual ?? "";
            string crit = (criterion ?? "").Trim();
            if (crit == "") return true;
            var between = Regex.Match(crit, @"^BETWEEN\s*\((.*)\s+AND\s+(.*)\)$", RegexOptions.IgnoreCase);
            if (between.Success)
                return Compare(actual, between.Groups[1].Value.Trim(), caseSensitive) >= 0 && Compare(actual, between.Groups[2].Value.Trim(), caseSensitive) <= 0;
            foreach (string op in new[] { ">=", "<=", "!=", "<>", "==", ">", "<", "=" })
                if (crit.StartsWith(op, StringComparison.Ordinal))
                    return Test(op, actual, crit.Substring(op.Length).Trim(), caseSensitive);
            return Like(actual, crit, caseSensitive);
        }

        public static bool Test(string op, string actual, string value, bool caseSensitive)
        {
            switch (op.ToUpperInvariant())
            {
                case "=": case "==": case "LIKE": return Like(actual, value, caseSensitive);
                case "!=": case "<>": return !Like(actual, value, caseSensitive);
                case ">": return Compare(actual, value, caseSensitive) > 0;
                case "<": return Compare(actual, value, caseSensitive) < 0;
                case ">=": return Compare(actual, value, caseSensitive) >= 0;
                case "<=": return Compare(actual, value, caseSensitive) <= 0;
                default: throw new SpfFault(6100, "Unknown comparison operator '" + op + "'.");
            }
        }

        static bool Like(string actual, string pattern, bool caseSensitive)
        {
            string regex = "^" + Regex.Escape(pattern).Replace(@"\*", ".*").Replace("%", ".*") + "$";
            return Regex.IsMatch(actual, regex, caseSensitive ? RegexOptions.None : RegexOptions.IgnoreCase);
        }

        /// <summary>Numbers compare as numbers; other text (server dates included) compares as text.</summary>
        static int Compare(string a, string b, bool caseSensitive)
        {
            if (double.TryParse(a, NumberStyles.Float, CultureInfo.InvariantCulture, out var x) &&
                double.TryParse(b, NumberStyles.Float, CultureInfo.InvariantCulture, out var y))
                return x.CompareTo(y);
            return caseSensitive ? string.CompareOrdinal(a, b) : string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
        }
    }

    /// <summary>An error the server reports to the client as a SOAP fault.</summary>
    class SpfFault : Exception
    {
        public readonly int Number;
        public SpfFault(int number, string message) : base(message) { Number = number; }
    }
}
