// Stand-in for the SPF server: the server methods. Each request is the <Query> element that the
// client's ServerRequest builds (Method, SessionInfo, then the method's own elements); each reply
// is a <Reply> element computed from the store. Errors the client reads: a SOAP fault (bad
// request, wrong login, no session), /Reply/Exception (an object not found) and
// /Reply/FailedItems/LoadResult (a create, update, delete or password change refused).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace SPFServerStandIn
{
    class Ctx
    {
        public Store S;
        public XmlElement Query;
        public XmlDocument Doc = new XmlDocument();
        public XmlElement Reply;
        public SpfObject User;
        public string Method, SessionID, BaseUrl;

        public string Text(string xpath) => Query.SelectSingleNode(xpath)?.InnerText;
        public IEnumerable<string> Texts(string xpath) => Query.SelectNodes(xpath).Cast<XmlNode>().Select(n => n.InnerText);
        public bool CaseSensitive => Text("SessionInfo/CaseSensitivity") == "Sensitive";

        public XmlElement Add(string name, string text = null, XmlElement parent = null)
        {
            var e = (XmlElement)(parent ?? Reply).AppendChild(Doc.CreateElement(name));
            if (text != null) e.InnerText = text;
            return e;
        }

        public XmlElement Container(IEnumerable<SpfObject> objects, string name = "Container", XmlElement parent = null)
        {
            var c = Add(name, null, parent);
            foreach (var o in objects) c.AppendChild(S.ToXml(Doc, o));
            return c;
        }

        /// <summary>The server's exception element, as SPF.Client.LoadException and SoapExceptionHelper read it.</summary>
        public XmlElement ExceptionNode(string name, int number, string message)
        {
            var e = Doc.CreateElement(name);
            e.SetAttribute("n", number.ToString());
            e.SetAttribute("m", message);
            e.SetAttribute("p", Method ?? "");
            e.SetAttribute("f", "SPFServer");
            e.AppendChild(Doc.CreateElement("Parameters"));
            return e;
        }

        public void Exception(int number, string message) => Reply.AppendChild(ExceptionNode("Exception", number, message));

        public void Failure(int number, string message, XmlElement objectXml)
        {
            var failed = (XmlElement)Reply.SelectSingleNode("FailedItems") ?? Add("FailedItems");
            var result = Add("LoadResult", null, failed);
            result.AppendChild(ExceptionNode("ObjectException", number, message));
            if (objectXml != null) Add("ObjectXml", null, result).AppendChild(Doc.ImportNode(objectXml, true));
        }

        /// <summary>The objects the request names by OBID (Object elements anywhere outside SessionInfo).</summary>
        public List<SpfObject> NamedObjects(bool reportUnknown)
        {
            var found = new List<SpfObject>();
            foreach (XmlElement e in Query.SelectNodes("*[not(self::SessionInfo)]/descendant-or-self::Object"))
            {
                var o = S.Find(e.GetAttribute("OBID"));
                if (o != null) { if (!found.Contains(o)) found.Add(o); }
                else if (reportUnknown) Exception(6953, "No object with OBID '" + e.GetAttribute("OBID") + "'.");
            }
            return found;
        }
    }

    static partial class Methods
    {
        /// <summary>The RENVATEC methods, kept by subject in the other Methods.*.cs files.</summary>
        static Methods()
        {
            foreach (var more in new[] { FactoryHandlers, ReportHandlers, ProductHandlers, WorkflowHandlers, SaveHandlers })
                foreach (var entry in more) Handlers[entry.Key] = entry.Value;
        }

        /// <summary>Methods a caller may send before it has a session.</summary>
        static readonly HashSet<string> Open = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "Login", "ValidateUser", "RENVATECIsAuthenticated" };

        static readonly Dictionary<string, Action<Ctx>> Handlers = new Dictionary<string, Action<Ctx>>(StringComparer.OrdinalIgnoreCase)
        {
            ["Login"] = Login,
            ["DisconnectUser"] = c => c.S.Sessions.Remove(c.SessionID),
            ["GetScopedBysForIDefs"] = GetScopedBysForIDefs,
            ["GetShortCutsForIDefs"] = c => { var d = c.Add("IDefs"); foreach (var i in c.Texts("IDef")) c.Add("IDef", null, d).SetAttribute("UID", i); },
            ["GetClientInfo"] = GetClientInfo,
            ["GetClassDefsWithTheirDomain"] = GetClassDefsWithTheirDomain,
            ["GetContainerIDsByDomain"] = GetContainerIDsByDomain,
            ["GetEnumListTypeEntries"] = c => ExpandFrom(c, c.S.Live.Where(o => o.UID == c.Text("EnumListTypeUID")), "+Contains"),
            ["Query"] = Query,
            ["QueryCount"] = Query,
            ["MultiConfigQuery"] = Query,
            ["MultiConfigQueryCount"] = Query,
            ["MultiConfigQueryCountLookdown"] = Query,
            ["MultiConfigPageQuery"] = Query,
            ["MultiConfigPageQueryLite"] = Query,
            ["GetObjByOBID"] = c => c.Container(c.NamedObjects(true)),
            ["GetObjsByOBID"] = GetObjsByOBID,
            ["GetObjsByOBIDLookdown"] = GetObjsByOBID,
            ["GetObjsByUID"] = c => c.Container(c.S.Live.Where(o => o.UID == c.Text("Criteria"))),
            ["GetObjByUIDAndDomain"] = GetObjByUIDAndDomain,
            ["ExpandRelation"] = ExpandRelation,
            ["MultiConfigExpandRelation"] = ExpandRelation,
            ["RHMExpandRelation"] = ExpandRelation,
            ["RHMExpandRelationCount"] = ExpandRelation,
            ["WizardProcessor"] = Loader,
            ["Loader"] = Loader,
            ["InternalLoader"] = Loader,
            ["Delete"] = c => Delete(c, false),
            ["Terminate"] = c => Delete(c, true),
            ["ChangeUserPassword"] = ChangeUserPassword,
            ["PrepareFilesForDownload"] = PrepareFilesForDownload,
            ["TransferFilesToViewDir"] = PrepareFilesForDownload,
            ["GetVaultForNewFile"] = FileServiceDetails,
            ["GetFileServiceDetailsForVault"] = FileServiceDetails,
            ["GetLocalHostAndAnyRemoteHost"] = c => { c.Add("LocalHost", new Uri(c.BaseUrl).Authority); c.Add("RemoteHost", ""); },
            ["RENVATECFeatureLicenseCheck"] = FeatureLicenseCheck,
            ["RENVATECIsAuthenticated"] = c => { c.Add("IsAuthenticated", "False"); c.Add("AuthenticationType", ""); },
            ["ValidateUser"] = ValidateUser,
            ["RENVATECGetRolesForUserInFactory"] = RolesForUserInFactories,
            ["RENVATECGetRolesForUserInFactories"] = RolesForUserInFactories,
            ["RENVATECGetClientMethods"] = ClientMethods,
        };

        public static XmlElement Process(Store store, XmlElement query, string baseUrl)
        {
            var c = new Ctx { S = store, Query = query, BaseUrl = baseUrl };
            c.Reply = (XmlElement)c.Doc.AppendChild(c.Doc.CreateElement("Reply"));
            c.Method = query?.LocalName == "Query" ? c.Text("Method") : null;
            if (string.IsNullOrEmpty(c.Method)) throw new SpfFault(6100, "The request has no Query/Method element.");
            if (!Handlers.TryGetValue(c.Method, out var handler))
                throw new SpfFault(6101, "The server has no method '" + c.Method + "'.");
            c.SessionID = c.Text("SessionInfo/SessionID");
            store.EffectivityDate = c.Text("SessionInfo/ApplyEffectivity") == "True" && !string.IsNullOrEmpty(c.Text("SessionInfo/EffectivityDate"))
                ? c.Text("SessionInfo/EffectivityDate") : null;
            if (c.SessionID != null && store.Sessions.TryGetValue(c.SessionID, out var userOBID)) c.User = store.Find(userOBID);
            if (c.User == null && !Open.Contains(c.Method))
                throw new SpfFault(6102, "Invalid or expired session; log in again.");
            handler(c);
            return c.Reply;
        }

        static SpfObject UserByLoginName(Store s, string name) =>
            s.Live.FirstOrDefault(o => o.Ifaces.ContainsKey("ISPFLoginUser") &&
                string.Equals(o.Get("ISPFLoginUser", "SPFLoginName"), name, StringComparison.OrdinalIgnoreCase));

        /// <summary>The stored hash matches the password given, or the hash itself (clients send the hash).</summary>
        static bool PasswordMatches(string storedHash, string given) =>
            !string.IsNullOrEmpty(given) && (storedHash == given || SPF.Utilities.SecurityUtilities.VerifyPassword(storedHash, given));

        static void Login(Ctx c)
        {
            var user = UserByLoginName(c.S, c.Text("UserName"));
            if (user == null || !PasswordMatches(user.Get("ISPFLoginUser", "SPFPassword"), c.Text("Password")))
                throw new SpfFault(6707, "Invalid username or password.");
            if (string.Equals(user.Prop("RENVATECUserIsLocked"), "True", StringComparison.OrdinalIgnoreCase))
                throw new SpfFault(6708, "The user account is locked.");
            // A NewPassword sent with the login (as its hash) replaces the password.
            if (!string.IsNullOrEmpty(c.Text("NewPassword"))) user.Set("ISPFLoginUser", "SPFPassword", c.Text("NewPassword"));
            string session = Guid.NewGuid().ToString();
            c.S.Sessions[session] = user.OBID;
            c.Add("SessionID", session);
            c.Container(new[] { user });
            // The user's default configuration, its item as the one level of each.
            c.S.DefaultConfigs.TryGetValue(user.OBID, out var config);
            var query = c.Add("ConfigurationQuery", null, c.Add("QueryConfigs"));
            query.SetAttribute("IncludeHigherConfiguration", "True");
            ConfigLevel(c, query, c.S.Find(config.Query));
            ConfigLevel(c, c.Add("ConfigurationCreate"), c.S.Find(config.Create));
            c.Container(RolesOf(c.S, user), "Roles");
        }

        /// <summary>A configuration's level for an item, as 010's SPFConfigurationLevel reads it.</summary>
        static void ConfigLevel(Ctx c, XmlElement configuration, SpfObject item)
        {
            if (item == null) return;
            var level = c.Add("Level", null, configuration);
            level.SetAttribute("DomainUID", item.Get("IObject", "DomainUID"));
            level.SetAttribute("UID", item.UID);
            level.SetAttribute("OBID", item.OBID);
            level.SetAttribute("ClassDefinitionUID", item.ClassDef);
            level.SetAttribute("Name", item.Name);
        }

        /// <summary>
        /// Roles assigned to a user: SPFRoleAssignment objects tie the user, the role and the
        /// configuration item (factory) they apply to; with configItems given, only those count.
        /// </summary>
        static IEnumerable<SpfObject> RolesOf(Store s, SpfObject user, ICollection<SpfObject> configItems = null)
        {
            var assignments = new List<SpfObject>();
            s.Expand(new[] { user }, "-SPFRoleAssignmentUser", assignments, new List<SpfObject>());
            var roles = new List<SpfObject>();
            foreach (var a in assignments)
            {
                var items = new List<SpfObject>();
                s.Expand(new[] { a }, "+SPFRoleAssignmentConfigItem", items, new List<SpfObject>());
                if (configItems == null || items.Any(configItems.Contains))
                    s.Expand(new[] { a }, "+SPFRoleAssignmentRole", roles, new List<SpfObject>());
            }
            return roles;
        }

        /// <summary>RENVATECGetRolesForUserInFactory (ConfigUID) and ...InFactories (Objects): the user's roles there.</summary>
        static void RolesForUserInFactories(Ctx c)
        {
            var user = c.S.ByUID(c.Text("UserUID")) ?? throw new SpfFault(6953, "No user with UID '" + c.Text("UserUID") + "'.");
            var factories = c.NamedObjects(false);
            if (c.Text("ConfigUID") != null) factories.Add(c.S.ByUID(c.Text("ConfigUID")));
            c.Container(RolesOf(c.S, user, factories));
        }

        /// <summary>RENVATECGetClientMethods: the SPFMethod objects related to the user's roles, the methods they allow.</summary>
        static void ClientMethods(Ctx c) => c.Container(RolesOf(c.S, c.User).Distinct()
            .SelectMany(r => c.S.RelsOf(r, null, true).Select(x => c.S.OtherEnd(x, true)).Concat(c.S.RelsOf(r, null, false).Select(x => c.S.OtherEnd(x, false))))
            .Where(o => o != null && o.ClassDef == "SPFMethod").Distinct());

        internal static readonly Dictionary<string, string> TypeUIDs = new Dictionary<string, string>
        { ["string"] = "StringType", ["boolean"] = "BooleanType", ["spfdatetime"] = "DateTimeType", ["int"] = "IntegerType", ["double"] = "DoubleType", ["yesno"] = "YesNoType", ["url"] = "UrlType" };

        /// <summary>Each interface's properties as found on the stored objects; types from the data file (an enum list's UID: an EnumListType scope), else spfdatetime for names ending in "Date", else string.</summary>
        static void GetScopedBysForIDefs(Ctx c)
        {
            var idefs = c.Add("IDefs");
            foreach (string idef in c.Texts("IDef"))
            {
                var e = c.Add("IDef", null, idefs);
                e.SetAttribute("UID", idef);
                e.SetAttribute("DAs", idef);
                var props = c.S.All.Where(o => o.Ifaces.ContainsKey(idef)).SelectMany(o => o.Ifaces[idef].Keys).Distinct();
                foreach (string p in props)
                {
                    var sby = c.Add("SBy", null, e);
                    string type = c.S.PropertyTypes.TryGetValue(p, out var t) ? t : p.EndsWith("Date") ? "spfdatetime" : "string";
                    sby.SetAttribute("UID", p);
                    sby.SetAttribute("TUID", TypeUIDs.TryGetValue(type, out var tuid) ? tuid : c.S.IsEnumList(type) ? "EnumListType" : type);
                    sby.SetAttribute("DAs", p);
                    sby.SetAttribute("SUID", type);
                    sby.SetAttribute("IUID", idef);
                    sby.SetAttribute("REQD", (p == "UID" || p == "OBID").ToString());
                }
            }
        }

        /// <summary>The user's options object (made on first use) with its SPFUserUserOptions relationship.</summary>
        static void GetClientInfo(Ctx c)
        {
            var rels = c.S.RelsOf(c.User, "SPFUserUserOptions", true).ToList();
            if (rels.Count == 0)
            {
                var options = c.S.NewObject("SPFUserOptions", null, "ISPFUserOptions");
                options.Set("IObject", "Name", c.User.Name + " options");
                options.Set("ISPFUserOptions", "SPFUserGUIPreferences", "");
                rels.Add(c.S.NewRel("SPFUserUserOptions", c.User, options));
            }
            c.Container(rels.Select(r => c.S.OtherEnd(r, true)).Concat(rels), "UserPrefs");
            if (c.Text("RetrieveUserPrefOnly") == "True") return;
            c.Add("FormPurposes");
            c.Add("IncludesRelDefs");
            c.Add("AccessibleModules");
        }

        static void GetClassDefsWithTheirDomain(Ctx c)
        {
            foreach (string cls in c.S.ClassDomains.Keys.Concat(c.S.All.Select(o => o.ClassDef)).Distinct())
            {
                var item = c.Add("Item");
                item.SetAttribute("ClassDefUID", cls);
                item.SetAttribute("DomainUID", c.S.DomainOf(cls));
            }
        }

        static void GetContainerIDsByDomain(Ctx c)
        {
            var pairs = c.S.Live.Select(o => new { D = o.Get("IObject", "DomainUID"), C = o.Get("IObject", "ContainerID") })
                .Where(p => !string.IsNullOrEmpty(p.C)).Distinct().OrderBy(p => p.D);
            foreach (var p in pairs)
            {
                var item = c.Add("Item");
                item.SetAttribute("DomainUID", p.D);
                item.SetAttribute("ContainerID", p.C);
            }
        }

        // ---- queries ----

        static bool MatchesQuery(Store s, SpfObject o, XmlElement qc, bool cs)
        {
            foreach (XmlElement e in qc.ChildNodes.OfType<XmlElement>())
            {
                switch (e.Name)
                {
                    case "QueryInterface":
                        if (!o.Ifaces.ContainsKey(e.GetAttribute("InterfaceUID"))) return false;
                        break;
                    case "QueryProperty":
                        if (!Store.Matches(o.Prop(e.GetAttribute("PropertyDefUID")), e.GetAttribute("Value"), cs)) return false;
                        break;
                    case "QueryPropertyWithCriteria":
                        // "Interface~Property~Operator~Value", optionally after a path part.
                        var p = e.GetAttribute("PropComparison").Split('~');
                        if (p.Length < 4) throw new SpfFault(6100, "Bad PropComparison '" + e.GetAttribute("PropComparison") + "'.");
                        int n = p.Length;
                        if (!Store.Test(p[n - 2], o.Get(p[n - 4], p[n - 3]) ?? "", p[n - 1], cs)) return false;
                        break;
                    case "QueryRel":
                        bool plus = e.GetAttribute("Direction") != "-";
                        if (!s.RelsOf(o, e.GetAttribute("RelDefUID"), plus).Select(r => s.OtherEnd(r, plus))
                                .Any(x => x != null && Store.Matches(x.Prop(e.GetAttribute("PropertyDefUID")), e.GetAttribute("Value"), cs)))
                            return false;
                        break;
                }
            }
            return true;
        }

        /// <summary>
        /// Query, QueryCount and the MultiConfig variants: objects matching every criterion of the
        /// QueryContainer, terminated ones only for the Lookdown variant. Count methods reply with
        /// the count and the matching OBIDs; page queries with the first page and every OBID.
        /// </summary>
        static void Query(Ctx c)
        {
            var qc = (XmlElement)c.Query.SelectSingleNode("QueryContainer");
            bool lookdown = c.Method.EndsWith("Lookdown"), page = c.Method.Contains("PageQuery");
            var hits = (lookdown ? c.S.All : c.S.Live)
                .Where(o => (qc == null || MatchesQuery(c.S, o, qc, c.CaseSensitive)) && (c.Text("RelationsOnly") != "True" || o.IsRel))
                .ToList();
            if (int.TryParse(c.Text("MAXTORETRIEVE"), out int max) && max > 0 && hits.Count > max) hits = hits.Take(max).ToList();
            c.Add("Count", hits.Count.ToString());
            bool multi = c.Method.StartsWith("MultiConfig");
            var objs = c.Add("OBJS");
            var items = multi ? c.Add("Config", null, objs) : objs;
            if (multi) items.SetAttribute("UID", "");
            foreach (var o in hits)
            {
                var i = c.Add("O", null, items);
                i.SetAttribute("o", o.OBID);
                i.SetAttribute("d", o.Get("IObject", "DomainUID"));
                i.SetAttribute("n", o.Name);
                i.SetAttribute("q", "");
            }
            if (c.Method.EndsWith("Count")) return;
            if (page && int.TryParse(c.Text("PageQuerySize"), out int size) && size > 0) hits = hits.Take(size).ToList();
            c.Container(hits);
        }

        /// <summary>One Container per Objects element of the request.</summary>
        static void GetObjsByOBID(Ctx c)
        {
            foreach (XmlElement objects in c.Query.SelectNodes("Objects"))
                c.Container(objects.SelectNodes("Object").Cast<XmlElement>().Select(e => c.S.Find(e.GetAttribute("OBID"))).Where(o => o != null));
        }

        /// <summary>The live object of the UID in the domain; where none lives, the one of that UID that ended last.</summary>
        static void GetObjByUIDAndDomain(Ctx c)
        {
            var all = c.S.All.Where(o => o.UID == c.Text("Criteria") && o.Get("IObject", "DomainUID") == c.Text("Domain")).ToList();
            var hits = all.Where(o => !c.S.Ended(o)).ToList();
            if (hits.Count == 0) hits = all.OrderByDescending(o => o.Get("IObject", "TerminationDate")).Take(1).ToList();
            if (hits.Count == 0) c.Exception(6953, "No object with UID '" + c.Text("Criteria") + "' in domain '" + c.Text("Domain") + "'.");
            c.Container(hits);
        }

        /// <summary>The objects reached from the named objects, with the relationships walked, and their count.</summary>
        static void ExpandRelation(Ctx c)
        {
            var sources = c.NamedObjects(true);
            string relation = c.Text("Relation");
            if (relation != null) { ExpandFrom(c, sources, relation); return; }
            // RHMExpandAllRelations: Object elements each listing Relations/Rel.
            if (c.Query.SelectSingleNode(".//Object/Relations/Rel") == null) throw new SpfFault(6100, c.Method + " needs a Relation.");
            var reached = new List<SpfObject>();
            var rels = new List<SpfObject>();
            foreach (XmlElement e in c.Query.SelectNodes(".//Object[Relations]"))
                foreach (XmlNode r in e.SelectNodes("Relations/Rel"))
                    c.S.Expand(sources.Where(o => o.OBID == e.GetAttribute("OBID")), r.InnerText, reached, rels);
            c.Add("Count", reached.Count.ToString());
            c.Container(reached.Concat(rels));
        }

        static void ExpandFrom(Ctx c, IEnumerable<SpfObject> sources, string relation)
        {
            var reached = new List<SpfObject>();
            var rels = new List<SpfObject>();
            c.S.Expand(sources, relation, reached, rels);
            // An edge is read by its own name: a relationship of that definition from each
            // source to each object its path reaches (made for the reply, not stored).
            if (relation.StartsWith("EDG_", StringComparison.Ordinal))
                foreach (var src in sources)
                {
                    var ends = new List<SpfObject>();
                    c.S.Expand(new[] { src }, relation, ends, new List<SpfObject>());
                    foreach (var end in ends)
                    {
                        var edge = new SpfObject { ClassDef = "Rel" };
                        foreach (var p in new[] { "CreationDate", "LastUpdatedDate", "TerminationDate", "DomainUID" }) edge.Set("IObject", p, src.Get("IObject", p));
                        edge.Set("IObject", "OBID", src.OBID + "." + relation + "." + end.OBID);
                        edge.Set("IObject", "UID", src.UID + "." + relation + "." + end.UID);
                        edge.Set("IObject", "Name", "");
                        edge.Set("IRel", "DefUID", relation);
                        edge.Set("IRel", "UID1", src.UID);
                        edge.Set("IRel", "OBID1", src.OBID);
                        edge.Set("IRel", "UID2", end.UID);
                        edge.Set("IRel", "OBID2", end.OBID);
                        rels.Add(edge);
                    }
                }
            c.Add("Count", reached.Count.ToString());
            c.Container(reached.Concat(rels));
        }

        // ---- create, update, delete ----

        /// <summary>
        /// WizardProcessor, Loader and InternalLoader: every object of the Container (and of its
        /// CreatesAndInstructionsOnly / UpdatesOnly containers) is created, or updated when its OBID
        /// is known; DeleteInstruction objects delete the object their IRefObject RefUID names.
        /// All of it is checked first and nothing is stored if any item fails. Relationships are
        /// made after plain objects, so their ends may be objects made by the same request.
        /// </summary>
        static void Loader(Ctx c)
        {
            if (c.Query.SelectSingleNode("Container") == null) throw new SpfFault(6100, c.Method + " needs a Container element.");
            var items = c.Query.SelectNodes("Container/descendant-or-self::*[IObject]").Cast<XmlElement>()
                .OrderBy(e => e.Name == "DeleteInstruction" ? 2 : e.Name == "Rel" ? 1 : 0).ToList();
            Func<XmlElement, SpfObject> existing = e => c.S.Find(e.SelectSingleNode("IObject/@OBID")?.Value);
            var newUIDs = new HashSet<string>(items.Where(e => existing(e) == null).Select(e => e.SelectSingleNode("IObject/@UID")?.Value));
            foreach (var e in items)
            {
                string uid1 = e.SelectSingleNode("IRel/@UID1")?.Value, uid2 = e.SelectSingleNode("IRel/@UID2")?.Value;
                if (e.Name == "DeleteInstruction" && c.S.ByUID(e.SelectSingleNode("IRefObject/@RefUID")?.Value) == null)
                    c.Failure(6953, "No object with UID '" + e.SelectSingleNode("IRefObject/@RefUID")?.Value + "' to delete.", e);
                else if (e.Name == "DeleteInstruction" || existing(e) != null) continue;
                else if (((XmlElement)e.ParentNode).GetAttribute("UpdatesOnly") == "True")
                    c.Failure(6953, "No object with OBID '" + e.SelectSingleNode("IObject/@OBID")?.Value + "' to update.", e);
                else if (e.Name == "Rel" && new[] { uid1, uid2 }.Any(u => c.S.ByUID(u) == null && !newUIDs.Contains(u)))
                    c.Failure(6954, "A relationship end (" + uid1 + ", " + uid2 + ") does not exist.", e);
            }
            if (c.Reply.SelectSingleNode("FailedItems") != null) return;
            var success = c.Add("Success");
            var created = c.Add("CreatedItems", null, success);
            var updated = c.Add("UpdatedItems", null, success);
            var processed = c.Add("ProcessedInstructions", null, success);
            var sent = new List<SpfObject>();
            var made = new List<SpfObject>();
            foreach (var e in items)
            {
                var obj = existing(e);
                if (e.Name == "DeleteInstruction") processed.AppendChild(DeleteInstruction(c, c.S.ByUID(e.SelectSingleNode("IRefObject/@RefUID").Value),
                    e.SelectSingleNode("IRefRel/@DeleteTransition")?.Value == "Terminated"));
                else if (obj != null)
                {
                    obj.Merge(e, true);
                    obj.Set("IObject", "LastUpdatedDate", Store.Now());
                    updated.AppendChild(c.S.ToXml(c.Doc, obj));
                    sent.Add(obj);
                }
                else
                {
                    sent.Add(obj = Create(c.S, e));
                    made.Add(obj);
                    created.AppendChild(c.S.ToXml(c.Doc, obj));
                }
            }
            var refresh = EndsOfNew(c.S, made).Except(sent).ToList();
            if (refresh.Count > 0) c.Container(refresh, "RefreshItems");
        }

        /// <summary>
        /// The ends of the new relationships among the objects. They go back to be refreshed, so
        /// that the client holds both ends when it links a new relationship to them.
        /// </summary>
        static IEnumerable<SpfObject> EndsOfNew(Store s, IEnumerable<SpfObject> created) =>
            created.Where(o => o.IsRel).SelectMany(r => new[] { s.OtherEnd(r, false), s.OtherEnd(r, true) }).Where(o => o != null);

        static SpfObject Create(Store s, XmlElement e)
        {
            var obj = s.FromXml(e);
            if (obj.IsRel) s.ResolveEnds(obj);
            s.Add(obj);
            string fileName = obj.Get("ISPFFile", "SPFLocalFileName");
            if (fileName != null && s.Uploads.TryGetValue(fileName, out var bytes)) s.Files[obj.OBID] = bytes;
            return obj;
        }

        /// <summary>Deletes the target, or with the transition Terminated terminates it (it stays, ended).</summary>
        static XmlElement DeleteInstruction(Ctx c, SpfObject target, bool terminate)
        {
            var done = c.Doc.CreateElement("DeleteInstruction");
            var r = (XmlElement)done.AppendChild(c.Doc.CreateElement("IRefObject"));
            r.SetAttribute("RefClass", target.ClassDef);
            r.SetAttribute("RefUID", target.UID);
            if (target.IsRel)
                foreach (var p in new[] { "DefUID", "UID1", "UID2" }) r.SetAttribute("Ref" + p, target.Get("IRel", p));
            Remove(c.S, target, terminate);
            return done;
        }

        /// <summary>Deletes (or terminates) an object with its relationships; returns what went.</summary>
        static List<SpfObject> Remove(Store s, SpfObject obj, bool terminate)
        {
            var gone = new List<SpfObject> { obj };
            if (!obj.IsRel) gone.AddRange(s.RelsOf(obj, null, true).Concat(s.RelsOf(obj, null, false)).ToList());
            foreach (var o in gone)
                if (terminate) o.Set("IObject", "TerminationDate", Store.Now());
                else s.Remove(o);
            return gone;
        }

        static void Delete(Ctx c, bool terminate)
        {
            var gone = new List<SpfObject>();
            foreach (var o in c.NamedObjects(true)) gone.AddRange(Remove(c.S, o, terminate));
            c.Container(gone, "DeletedItems");
        }

        /// <summary>OldPassword is the hash the client holds (or the password); NewPassword is stored as sent.</summary>
        static void ChangeUserPassword(Ctx c)
        {
            var user = UserByLoginName(c.S, c.Text("UserName"));
            if (user == null || user != c.User)
                c.Failure(7229, "Only the logged-in user can change the password of '" + c.Text("UserName") + "'.", null);
            else if (!PasswordMatches(user.Get("ISPFLoginUser", "SPFPassword"), c.Text("OldPassword")))
                c.Failure(7229, "The old password is wrong.", null);
            else if (string.IsNullOrEmpty(c.Text("NewPassword")))
                c.Failure(7229, "The new password is empty.", null);
            else
            {
                user.Set("ISPFLoginUser", "SPFPassword", c.Text("NewPassword"));
                user.Set("ISPFLoginUser", "SPFLastPasswordUpdate", Store.Now());
                c.Container(new[] { user }, "UpdatedItems", c.Add("Success"));
            }
        }

        // ---- files ----

        /// <summary>The named file objects, each with DynFileURL set to the address the file downloads from.</summary>
        static void PrepareFilesForDownload(Ctx c)
        {
            var container = c.Add("Container");
            foreach (var o in c.NamedObjects(true))
            {
                var e = c.S.ToXml(c.Doc, o);
                string name = o.Get("ISPFFile", "SPFLocalFileName");
                if (name == null) c.Exception(6955, "Object '" + o.Name + "' is not a file.");
                else if (!c.S.Files.ContainsKey(o.OBID) && !c.S.Uploads.ContainsKey(name)) c.Exception(6717, "File '" + name + "' has no content on the server.");
                else ((XmlElement)e.SelectSingleNode("ISPFFile")).SetAttribute("DynFileURL", c.BaseUrl + "Files/" + o.OBID + "/" + Uri.EscapeDataString(name));
                container.AppendChild(e);
            }
        }

        /// <summary>The vault (the first ISPFVault object) and where its files are uploaded: this server.</summary>
        static void FileServiceDetails(Ctx c)
        {
            var vault = c.S.Live.FirstOrDefault(o => o.Ifaces.ContainsKey("ISPFVault"));
            var url = new Uri(c.BaseUrl);
            c.Add("VaultOBID", vault?.OBID ?? "");
            c.Add("FileServiceHTTPScheme", url.Scheme);
            c.Add("FileServiceHost", url.Authority);
            c.Add("FileServiceDirectory", url.AbsolutePath.Trim('/'));
            c.Container(vault == null ? new SpfObject[0] : new[] { vault });
        }

        // ---- RENVATEC ----

        /// <summary>The licence check: this stand-in holds no licences, so every check-out and check-in is refused.</summary>
        static void FeatureLicenseCheck(Ctx c)
        {
            c.Add("Result", "False");
            c.Exception(6900, "No license is available for feature " + c.Text("LicenseFeature") + " (" + c.Text("LicenseFunction") + ").");
        }

        /// <summary>ValidateUser: lock a user, send a reset code (written to the console), reset a password with it.</summary>
        static void ValidateUser(Ctx c)
        {
            string action = c.Text("UserAction");
            if (action == "ResetPassword")
            {
                if (!c.S.ResetCodes.TryGetValue(c.Text("ResetCode") ?? "", out var obid) || string.IsNullOrEmpty(c.Text("NewPassword")))
                    throw new SpfFault(6709, "The verification code is not valid.");
                c.S.ResetCodes.Remove(c.Text("ResetCode"));
                var u = c.S.Find(obid);
                u.Set("ISPFLoginUser", "SPFPassword", SPF.Utilities.SecurityUtilities.CreateHashFromPassword(c.Text("NewPassword")));
                u.Set("IMMSUser", "RENVATECUserIsLocked", "False");
                c.Add("Success", "True");
                return;
            }
            var user = UserByLoginName(c.S, c.Text("UserName")) ?? throw new SpfFault(6707, "Invalid username or password.");
            if (action == "RENVATECLockRENVATECUser")
                user.Set("IMMSUser", "RENVATECUserIsLocked", "True");
            else if (action == "SendResetCode")
            {
                string code = new Random().Next(100000, 1000000).ToString();
                c.S.ResetCodes[code] = user.OBID;
                Console.WriteLine("Verification code for " + user.Get("ISPFLoginUser", "SPFLoginName") + ": " + code);
            }
            else throw new SpfFault(6100, "Unknown UserAction '" + action + "'.");
            c.Add("Success", "True");
        }
    }
}
