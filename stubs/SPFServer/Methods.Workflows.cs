// Stand-in for the SPF server: the RENVATEC server methods for workflows, computed from the store.
// A template (ISPFWorkflowTemplate) is offered for the interfaces related to it by
// SPFInterfaceDefWorkflowTemplate. Attaching it to an item copies it into a running workflow
// (ISPFObjectWorkflow: SPFWorkflowStatus WF-A, or WF-C when completed, which ends it; SPFWorkflowOnHoldInd)
// related to the item by SPFItemWorkflow: its steps (ISPFObjectWorkflowStep: SPFStepStatus NR
// not ready, RS ready, CO completed, RJ rejected), their routes, recipients and checklists.
// Step actions check that the workflow runs, the step is ready, the caller is a recipient (or
// holds a recipient role) and the step allows the action; a refusal is a failure the client
// throws. Changes go back as NewItems, RefreshItems and DeletedItems, which the client applies.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;

namespace SPFServerStandIn
{
    static partial class Methods
    {
        static readonly Dictionary<string, Action<Ctx>> WorkflowHandlers = new Dictionary<string, Action<Ctx>>(StringComparer.OrdinalIgnoreCase)
        {
            ["RENVATECWorkflowAPI"] = WorkflowAPI,
            ["GetWorkflowsForAttach"] = c => c.Container(TemplatesFor(c.S, c.NamedObjects(true).SelectMany(o => o.Ifaces.Keys))),
            ["RENVATECAttachWorkflow"] = AttachWorkflow,
            ["GetWorkflowForView"] = WorkflowOf,
            ["GetWorkflowForEdit"] = WorkflowOf,
            ["GetLatestWorkflowForView"] = WorkflowOf,
            ["@GetLatestWorkflowForView"] = WorkflowOf,
            ["GetLatestWorkflowForEdit"] = WorkflowOf,
            ["GetWorkflowStepsForLoginUser"] = StepsForLoginUser,
            ["RENVATECGetWorkflowsReport"] = WorkflowsReport,
            ["SignOffStep"] = StepAction,
            ["ClaimStep"] = StepAction,
            ["RejectStep"] = StepAction,
            ["Unclaim"] = StepAction,
            ["ReassignStep"] = ReassignStep,
            ["PutWorkflowOnHold"] = c => Hold(c, true),
            ["TakeWorkflowOffHold"] = c => Hold(c, false),
            ["DeleteWorkflow"] = DeleteWorkflow,
        };

        /// <summary>What a workflow method changed, sent back for the client to apply.</summary>
        class WfChanges
        {
            public readonly List<SpfObject> New = new List<SpfObject>(), Updated = new List<SpfObject>(), Deleted = new List<SpfObject>();

            public void Touch(SpfObject o)
            {
                o.Set("IObject", "LastUpdatedDate", Store.Now());
                if (!New.Contains(o) && !Updated.Contains(o)) Updated.Add(o);
            }

            public void Reply(Ctx c)
            {
                if (New.Count > 0) c.Container(New, "NewItems");
                var refresh = Updated.Concat(EndsOfNew(c.S, New)).Except(New).Except(Deleted).ToList();
                if (refresh.Count > 0) c.Container(refresh, "RefreshItems");
                if (Deleted.Count > 0) c.Container(Deleted, "DeletedItems");
            }
        }

        static SpfObject WfNew(Ctx c, WfChanges ch, string classDef, string name, params string[] ifaces)
        {
            var o = c.S.NewObject(classDef, null, ifaces);
            o.Set("IObject", "Name", name ?? "");
            o.Set("IObject", "CreationUser", c.User.Name);
            ch.New.Add(o);
            return o;
        }

        static SpfObject WfRel(Ctx c, WfChanges ch, string defUID, SpfObject end1, SpfObject end2, string order = null)
        {
            var rel = c.S.NewRel(defUID, end1, end2);
            if (order != null) rel.Set("IRel", "OrderValue", order);
            ch.New.Add(rel);
            return rel;
        }

        /// <summary>Deletes the objects with their relationships.</summary>
        static void WfDrop(Ctx c, WfChanges ch, IEnumerable<SpfObject> objects)
        {
            foreach (var o in objects.ToList())
                foreach (var gone in Remove(c.S, o, false))
                    if (!ch.Deleted.Contains(gone)) ch.Deleted.Add(gone);
        }

        static SpfObject First(Store s, SpfObject o, string defUID, bool plus = true) => o == null ? null : Related(s, o, defUID, plus).FirstOrDefault();

        static string StepStatus(SpfObject step) => step.Get("ISPFObjectWorkflowStep", "SPFStepStatus") ?? "";

        static bool IsTrue(string value) => string.Equals(value, "True", StringComparison.OrdinalIgnoreCase);

        static SpfObject WorkflowOfStep(Store s, SpfObject step) => First(s, step, "SPFWorkflowWorkflowStep", false);

        static bool Running(SpfObject workflow) =>
            workflow.Ifaces.ContainsKey("ISPFObjectWorkflow") && workflow.Get("ISPFObjectWorkflow", "SPFWorkflowStatus") != "WF-C";

        static SpfObject ActiveWorkflow(Store s, SpfObject item) => item == null ? null : Related(s, item, "SPFItemWorkflow", true).FirstOrDefault(Running);

        /// <summary>The step class (Work, Approval, Information ...) through the step's definition.</summary>
        static SpfObject StepClass(Store s, SpfObject step) => First(s, First(s, step, "SPFWorkflowStepStepDef"), "SPFStepDefStepClass");

        static bool NeedsClaim(SpfObject step) =>
            !IsTrue(step.Get("ISPFObjectWorkflowStep", "SPFStepClaimedInd")) &&
            new[] { "OneUserPerStep", "e1OneUserPerStep", "OneUserPerRole", "e1OneUserPerRole" }.Contains(step.Get("ISPFWorkflowStep", "SPFStepGroupAssignInd"));

        /// <summary>Whether the user is a recipient of the step, or holds one of its recipient roles.</summary>
        static bool IsRecipient(Ctx c, SpfObject step)
        {
            var roles = RolesOf(c.S, c.User).ToList();
            return Related(c.S, step, "SPFWorkflowStepStepRecipient", true).Any(r =>
                Related(c.S, r, "SPFRecipientUser", true).Contains(c.User) || Related(c.S, r, "SPFRecipientRole", true).Any(roles.Contains));
        }

        /// <summary>The templates attached for any of the interfaces.</summary>
        static List<SpfObject> TemplatesFor(Store s, IEnumerable<string> interfaceDefs) =>
            interfaceDefs.Distinct().Select(s.ByUID).Where(i => i != null)
                .SelectMany(i => Related(s, i, "SPFInterfaceDefWorkflowTemplate", true))
                .Where(t => t.Ifaces.ContainsKey("ISPFWorkflowTemplate")).Distinct().OrderBy(t => t.Name).ToList();

        /// <summary>RENVATECWorkflowAPI: GetWorkflowsForAttach lists the templates for InterfaceDef.</summary>
        static void WorkflowAPI(Ctx c)
        {
            if (c.Text("WorkflowAPI") != "GetWorkflowsForAttach")
                throw new SpfFault(6100, "Unknown WorkflowAPI '" + c.Text("WorkflowAPI") + "'.");
            c.Container(TemplatesFor(c.S, c.Texts("InterfaceDef")));
        }

        // ---- attach ----

        /// <summary>
        /// RENVATECAttachWorkflow: the item (the request's Object) gets a running copy of the
        /// template (WorkflowTemplate/Object, or the template in the request's Container, whose
        /// new step recipients replace the template's for their steps). Refused when the item
        /// already has a running workflow or the template is not offered for its interfaces.
        /// </summary>
        static void AttachWorkflow(Ctx c)
        {
            var item = c.S.Find((c.Query.SelectSingleNode("Object") as XmlElement)?.GetAttribute("OBID"));
            var container = c.Query.SelectSingleNode("Container") as XmlElement;
            string templateOBID = (c.Query.SelectSingleNode("WorkflowTemplate/Object") as XmlElement)?.GetAttribute("OBID")
                ?? container?.SelectSingleNode("*[ISPFWorkflowTemplate]/IObject/@OBID")?.Value;
            var template = c.S.Find(templateOBID);
            if (item == null || template == null || !template.Ifaces.ContainsKey("ISPFWorkflowTemplate"))
            {
                c.Failure(6953, item == null ? "No object to attach the workflow to." : "No workflow template '" + templateOBID + "'.", null);
                return;
            }
            if (ActiveWorkflow(c.S, item) != null)
            {
                c.Failure(7301, "'" + item.Name + "' is already in a workflow.", null);
                return;
            }
            if (!TemplatesFor(c.S, item.Ifaces.Keys).Contains(template))
            {
                c.Failure(7302, "The workflow '" + template.Name + "' is not for '" + item.Name + "'.", null);
                return;
            }
            var ch = new WfChanges();
            var workflow = Instantiate(c, ch, template, container == null ? null : NewRecipients(c, container));
            WfRel(c, ch, "SPFItemWorkflow", item, workflow);
            SetActiveCount(ch, item, +1);
            ch.Reply(c);
        }

        /// <summary>
        /// The recipients a container brings for each template step: the new recipient objects
        /// (UIDs the store does not know) with the users, roles and reasons their new
        /// relationships name.
        /// </summary>
        static Dictionary<string, List<Tuple<SpfObject, List<Tuple<string, SpfObject>>>>> NewRecipients(Ctx c, XmlElement container)
        {
            var result = new Dictionary<string, List<Tuple<SpfObject, List<Tuple<string, SpfObject>>>>>();
            var rels = container.SelectNodes("Rel/IRel").Cast<XmlElement>().ToList();
            foreach (XmlElement e in container.SelectNodes("*[ISPFWorkflowStepRecipient]"))
            {
                string uid = e.SelectSingleNode("IObject/@UID")?.Value;
                if (c.S.ByUID(uid) != null) continue;
                var recipient = c.S.FromXml(e);
                var step = rels.Where(r => r.GetAttribute("DefUID") == "SPFWorkflowStepStepRecipient" && r.GetAttribute("UID2") == uid)
                    .Select(r => r.GetAttribute("UID1")).FirstOrDefault();
                if (step == null) continue;
                var targets = rels.Where(r => r.GetAttribute("UID1") == uid && c.S.ByUID(r.GetAttribute("UID2")) != null)
                    .Select(r => Tuple.Create(r.GetAttribute("DefUID"), c.S.ByUID(r.GetAttribute("UID2")))).ToList();
                if (!result.ContainsKey(step)) result[step] = new List<Tuple<SpfObject, List<Tuple<string, SpfObject>>>>();
                result[step].Add(Tuple.Create(recipient, targets));
            }
            return result;
        }

        static readonly string[] RecipientRels = { "SPFRecipientUser", "SPFRecipientRole", "SPFRecipientRFR" };

        /// <summary>A running copy of the template: the workflow, its steps with their routes, definitions, statuses, recipients and checklists; the first step starts.</summary>
        static SpfObject Instantiate(Ctx c, WfChanges ch, SpfObject template, Dictionary<string, List<Tuple<SpfObject, List<Tuple<string, SpfObject>>>>> newRecipients)
        {
            var workflow = WfNew(c, ch, "SPFWorkflow", template.Name, "ISPFWorkflow", "ISPFObjectWorkflow");
            workflow.Set("IObject", "Description", template.Get("IObject", "Description") ?? "");
            foreach (var p in template.Ifaces["ISPFWorkflow"]) workflow.Set("ISPFWorkflow", p.Key, p.Value);
            string factory = (c.Query.SelectSingleNode("SessionInfo/ConfigurationCreate/Level[last()]") as XmlElement)?.GetAttribute("UID");
            workflow.Set("ISPFWorkflow", "RENVATECWorkflowFactoryUID", c.S.ByUID(factory) != null ? factory : "");
            workflow.Set("ISPFObjectWorkflow", "SPFWorkflowStatus", "WF-A");
            workflow.Set("ISPFObjectWorkflow", "SPFWorkflowOnHoldInd", "False");
            workflow.Set("ISPFObjectWorkflow", "SPFWorkflowCompletedDate", "");
            var copies = new Dictionary<SpfObject, SpfObject>();
            int order = 0;
            foreach (var ts in Related(c.S, template, "SPFWorkflowWorkflowStep", true))
            {
                var step = WfNew(c, ch, "SPFWorkflowStep", ts.Name, "ISPFWorkflowStep", "ISPFObjectWorkflowStep");
                step.Set("IObject", "Description", ts.Get("IObject", "Description") ?? "");
                if (ts.Ifaces.ContainsKey("ISPFWorkflowStep")) foreach (var p in ts.Ifaces["ISPFWorkflowStep"]) step.Set("ISPFWorkflowStep", p.Key, p.Value);
                foreach (var p in new[] { "SPFStepStartDate", "SPFStepTargetDate", "SPFStepCompletedDate", "SPFStepMsgFromPreviousStep", "SPFStepComments" })
                    step.Set("ISPFObjectWorkflowStep", p, "");
                step.Set("ISPFObjectWorkflowStep", "SPFStepStatus", "NR");
                step.Set("ISPFObjectWorkflowStep", "SPFStepClaimedInd", "False");
                WfRel(c, ch, "SPFWorkflowWorkflowStep", workflow, step, (++order).ToString());
                copies[ts] = step;
            }
            foreach (var pair in copies)
            {
                SpfObject ts = pair.Key, step = pair.Value;
                foreach (var def in new[] { "SPFWorkflowStepSuccessStep", "SPFWorkflowStepFailureStep" })
                    foreach (var target in Related(c.S, ts, def, true).Where(copies.ContainsKey)) WfRel(c, ch, def, step, copies[target]);
                foreach (var def in new[] { "SPFWorkflowStepStepDef", "SPFWorkflowStepSuccessStatus", "SPFWorkflowStepFailureStatus" })
                    foreach (var target in Related(c.S, ts, def, true)) WfRel(c, ch, def, step, target);
                var recipients = newRecipients != null && newRecipients.TryGetValue(ts.UID, out var given) ? given
                    : Related(c.S, ts, "SPFWorkflowStepStepRecipient", true)
                        .Select(r => Tuple.Create(r, RecipientRels.SelectMany(d => Related(c.S, r, d, true).Select(t => Tuple.Create(d, t))).ToList())).ToList();
                foreach (var r in recipients) CopyRecipient(c, ch, step, r.Item1, r.Item2, "SPFWorkflowStepStepRecipient");
                var checklist = First(c.S, ts, "SPFTemplateWorkflowStepWorkflowStepChkLst");
                if (checklist == null) continue;
                var list = WfNew(c, ch, "SPFWorkflowStepChkLst", checklist.Name, "ISPFObjectWorkflowStepChkLst");
                WfRel(c, ch, "SPFObjectWorkflowStepWorkflowStepChkLst", step, list);
                int n = 0;
                foreach (var ti in Related(c.S, checklist, "SPFWrkFlwCheckListCheckListItem", true))
                {
                    var entry = WfNew(c, ch, "SPFWorkflowStepChkLstItem", ti.Name, "ISPFWorkflowStepChkLstItem", "ISPFObjectWorkflowStepChkLstItem");
                    entry.Set("IObject", "Description", ti.Get("IObject", "Description") ?? "");
                    foreach (var p in ti.Ifaces["ISPFWorkflowStepChkLstItem"]) entry.Set("ISPFWorkflowStepChkLstItem", p.Key, p.Value);
                    foreach (var p in new[] { "SPFWFSCHKValue", "SPFWFSCHKComments", "SPFWFSCHKAllocatedTo" }) entry.Set("ISPFObjectWorkflowStepChkLstItem", p, "");
                    WfRel(c, ch, "SPFWrkFlwCheckListCheckListItem", list, entry, (++n).ToString());
                }
            }
            var first = First(c.S, template, "SPFWorkflowFirstStep") ?? copies.Keys.FirstOrDefault();
            if (first != null)
            {
                WfRel(c, ch, "SPFWorkflowFirstStep", workflow, copies[first]);
                StartStep(c, ch, copies[first], "");
            }
            return workflow;
        }

        static SpfObject CopyRecipient(Ctx c, WfChanges ch, SpfObject step, SpfObject source, List<Tuple<string, SpfObject>> targets, string stepRel)
        {
            var copy = WfNew(c, ch, "SPFWorkflowStepRecipient", source.Name, "ISPFWorkflowStepRecipient", "ISPFRecipient");
            foreach (var i in new[] { "ISPFWorkflowStepRecipient", "ISPFRecipient" })
                if (source.Ifaces.ContainsKey(i)) foreach (var p in source.Ifaces[i]) copy.Set(i, p.Key, p.Value);
            WfRel(c, ch, stepRel, step, copy);
            foreach (var t in targets.Where(t => RecipientRels.Contains(t.Item1))) WfRel(c, ch, t.Item1, copy, t.Item2);
            return copy;
        }

        static void SetActiveCount(WfChanges ch, SpfObject item, int change)
        {
            int.TryParse(item.Get("ISPFWorkflowItem", "SPFActiveWorkflowCount"), out int count);
            item.Set("ISPFWorkflowItem", "SPFActiveWorkflowCount", Math.Max(0, count + change).ToString());
            ch.Touch(item);
        }

        /// <summary>The step becomes ready (again): started now, due after its duration in days, unclaimed.</summary>
        static void StartStep(Ctx c, WfChanges ch, SpfObject step, string message)
        {
            GiveBack(c, ch, step);
            int.TryParse(step.Get("ISPFWorkflowStep", "SPFStepDuration"), out int days);
            var now = DateTime.UtcNow;
            step.Set("ISPFObjectWorkflowStep", "SPFStepStatus", "RS");
            step.Set("ISPFObjectWorkflowStep", "SPFStepStartDate", Store.Now());
            step.Set("ISPFObjectWorkflowStep", "SPFStepTargetDate", now.AddDays(Math.Max(days, 1)).ToString("yyyy/MM/dd-HH:mm:ss:fff", CultureInfo.InvariantCulture));
            step.Set("ISPFObjectWorkflowStep", "SPFStepCompletedDate", "");
            step.Set("ISPFObjectWorkflowStep", "SPFStepMsgFromPreviousStep", message ?? "");
            ch.Touch(step);
        }

        /// <summary>A claimed step goes back to its original recipients, unclaimed.</summary>
        static void GiveBack(Ctx c, WfChanges ch, SpfObject step)
        {
            if (!IsTrue(step.Get("ISPFObjectWorkflowStep", "SPFStepClaimedInd"))) return;
            var originals = Related(c.S, step, "SPFOriginalWFStepStepRecipient", true);
            if (originals.Count > 0) WfDrop(c, ch, Related(c.S, step, "SPFWorkflowStepStepRecipient", true));
            foreach (var o in originals)
            {
                WfDrop(c, ch, c.S.RelsOf(o, "SPFOriginalWFStepStepRecipient", false));
                WfRel(c, ch, "SPFWorkflowStepStepRecipient", step, o);
            }
            step.Set("ISPFObjectWorkflowStep", "SPFStepClaimedInd", "False");
            ch.Touch(step);
        }

        static void EndStep(WfChanges ch, SpfObject step, string status, string comments)
        {
            step.Set("ISPFObjectWorkflowStep", "SPFStepStatus", status);
            step.Set("ISPFObjectWorkflowStep", "SPFStepCompletedDate", Store.Now());
            step.Set("ISPFObjectWorkflowStep", "SPFStepComments", comments ?? "");
            ch.Touch(step);
        }

        // ---- reads ----

        /// <summary>
        /// The workflow with its steps below it (and their relationships): the object's own for a
        /// workflow, the latest one attached for a workflow item; none for an item without one.
        /// </summary>
        static void WorkflowOf(Ctx c)
        {
            var obj = c.NamedObjects(true).FirstOrDefault();
            if (obj == null) { c.Container(new SpfObject[0]); return; }
            var workflow = obj.Ifaces.ContainsKey("ISPFWorkflow") ? obj
                : Related(c.S, obj, "SPFItemWorkflow", true).OrderBy(w => w.Get("IObject", "CreationDate")).LastOrDefault();
            if (workflow == null) { c.Container(new SpfObject[0]); return; }
            TreeContainer(c, new[] { new TreeNode { Obj = workflow, Children = Related(c.S, workflow, "SPFWorkflowWorkflowStep", true).Select(s => new TreeNode { Obj = s }).ToList() } });
        }

        /// <summary>
        /// GetWorkflowStepsForLoginUser: in Reply/Objects, each running workflow (not on hold)
        /// with the steps of StepStatus (RS) the user is a recipient of below it.
        /// </summary>
        static void StepsForLoginUser(Ctx c)
        {
            string status = c.Text("StepStatus") ?? "RS";
            var roots = new List<TreeNode>();
            foreach (var workflow in c.S.Live.Where(o => o.Ifaces.ContainsKey("ISPFObjectWorkflow") && Running(o) && !IsTrue(o.Get("ISPFObjectWorkflow", "SPFWorkflowOnHoldInd"))))
            {
                var mine = Related(c.S, workflow, "SPFWorkflowWorkflowStep", true).Where(s => StepStatus(s) == status && IsRecipient(c, s)).ToList();
                if (mine.Count > 0) roots.Add(new TreeNode { Obj = workflow, Children = mine.Select(s => new TreeNode { Obj = s }).ToList() });
            }
            TreeContainer(c, roots, null, "Objects");
        }

        /// <summary>
        /// RENVATECGetWorkflowsReport: the running workflows, or with WorkflowName the completed
        /// ones of that name pattern completed between CompletedStartDate and CompletedEndDate;
        /// below each its steps (with the users and roles of their recipients) and its item.
        /// </summary>
        static void WorkflowsReport(Ctx c)
        {
            bool completed = c.Text("WorkflowName") != null;
            string from = c.Text("CompletedStartDate") ?? "", to = c.Text("CompletedEndDate") ?? Store.EndOfTime;
            // A completed workflow ends (is terminated) when it completes.
            var workflows = (completed ? c.S.All : c.S.Live).Where(o => o.Ifaces.ContainsKey("ISPFObjectWorkflow") && Running(o) != completed);
            if (completed)
                workflows = workflows.Where(w => Store.Matches(w.Name, c.Text("WorkflowName"), c.CaseSensitive) &&
                    string.CompareOrdinal(w.Get("ISPFObjectWorkflow", "SPFWorkflowCompletedDate") ?? "", from) >= 0 &&
                    string.CompareOrdinal(w.Get("ISPFObjectWorkflow", "SPFWorkflowCompletedDate") ?? "", to) <= 0);
            TreeContainer(c, workflows.OrderBy(w => w.Get("IObject", "CreationDate")).Select(w => new TreeNode
            {
                Obj = w,
                Children = Related(c.S, w, "SPFWorkflowWorkflowStep", true).Select(s => new TreeNode
                {
                    Obj = s,
                    Children = Related(c.S, s, "SPFWorkflowStepStepRecipient", true)
                        .SelectMany(r => Related(c.S, r, "SPFRecipientUser", true).Concat(Related(c.S, r, "SPFRecipientRole", true)))
                        .Select(x => new TreeNode { Obj = x }).ToList()
                }).Concat(Related(c.S, w, "SPFItemWorkflow", false).Select(i => new TreeNode { Obj = i })).ToList()
            }));
        }

        // ---- step actions ----

        /// <summary>Why the user may not act on the step now, or null.</summary>
        static string StepRefusal(Ctx c, SpfObject step)
        {
            if (!step.Ifaces.ContainsKey("ISPFObjectWorkflowStep")) return "'" + step.Name + "' is not a step of a running workflow.";
            var workflow = WorkflowOfStep(c.S, step);
            if (workflow == null || !Running(workflow)) return "The workflow of step '" + step.Name + "' is not running.";
            if (IsTrue(workflow.Get("ISPFObjectWorkflow", "SPFWorkflowOnHoldInd"))) return "The workflow of step '" + step.Name + "' is paused.";
            if (StepStatus(step) != "RS") return "Step '" + step.Name + "' is not ready.";
            if (!IsRecipient(c, step)) return "Step '" + step.Name + "' is not assigned to " + c.User.Name + ".";
            return null;
        }

        /// <summary>
        /// SignOffStep, ClaimStep, RejectStep and Unclaim on the request's steps (Objects), with
        /// Comments and MessageToNextStep. Sign-off needs the step claimed when it must be, and
        /// its checklist completed when the step requires it; then the next steps start, or the
        /// workflow completes. A claim is for a step that must be claimed; the caller becomes its
        /// recipient and the original recipients are kept (SPFOriginalWFStepStepRecipient).
        /// Reject needs a failure step (and a class that allows it): that step starts again.
        /// Unclaim gives a claimed step back to its original recipients.
        /// </summary>
        static void StepAction(Ctx c)
        {
            var steps = c.NamedObjects(true);
            if (steps.Count == 0) c.Failure(6953, c.Method + " names no step.", null);
            foreach (var step in steps)
            {
                string refusal = StepRefusal(c, step) ?? ActionRefusal(c, step);
                if (refusal != null) c.Failure(7310, refusal, c.S.ToXml(c.Doc, step));
            }
            if (c.Reply.SelectSingleNode("FailedItems") != null) return;
            var ch = new WfChanges();
            string comments = c.Text("Comments") ?? "", message = c.Text("MessageToNextStep") ?? "";
            foreach (var step in steps)
            {
                var workflow = WorkflowOfStep(c.S, step);
                switch (c.Method.ToLowerInvariant())
                {
                    case "signoffstep":
                        EndStep(ch, step, "CO", comments);
                        var next = Related(c.S, step, "SPFWorkflowStepSuccessStep", true);
                        foreach (var n in next) StartStep(c, ch, n, message);
                        if (next.Count == 0 && !Related(c.S, workflow, "SPFWorkflowWorkflowStep", true).Any(s => StepStatus(s) == "RS"))
                        {
                            workflow.Set("ISPFObjectWorkflow", "SPFWorkflowStatus", "WF-C");
                            workflow.Set("ISPFObjectWorkflow", "SPFWorkflowCompletedDate", Store.Now());
                            workflow.Set("IObject", "TerminationDate", workflow.Get("ISPFObjectWorkflow", "SPFWorkflowCompletedDate"));
                            ch.Touch(workflow);
                            foreach (var item in Related(c.S, workflow, "SPFItemWorkflow", false)) SetActiveCount(ch, item, -1);
                        }
                        break;
                    case "claimstep":
                        foreach (var r in Related(c.S, step, "SPFWorkflowStepStepRecipient", true))
                        {
                            CopyRecipient(c, ch, step, r, RecipientRels.SelectMany(d => Related(c.S, r, d, true).Select(t => Tuple.Create(d, t))).ToList(), "SPFOriginalWFStepStepRecipient");
                            WfDrop(c, ch, c.S.RelsOf(r, "SPFRecipientRole", true).Concat(c.S.RelsOf(r, "SPFRecipientUser", true)));
                        }
                        var own = Related(c.S, step, "SPFWorkflowStepStepRecipient", true).FirstOrDefault();
                        if (own != null) WfRel(c, ch, "SPFRecipientUser", own, c.User);
                        step.Set("ISPFObjectWorkflowStep", "SPFStepClaimedInd", "True");
                        ch.Touch(step);
                        break;
                    case "unclaim":
                        GiveBack(c, ch, step);
                        break;
                    case "rejectstep":
                        EndStep(ch, step, "RJ", comments);
                        foreach (var back in Related(c.S, step, "SPFWorkflowStepFailureStep", true)) StartStep(c, ch, back, message);
                        break;
                }
                ch.Touch(workflow);
            }
            ch.Reply(c);
        }

        /// <summary>Why the step does not allow this action, or null.</summary>
        static string ActionRefusal(Ctx c, SpfObject step)
        {
            switch (c.Method.ToLowerInvariant())
            {
                case "signoffstep":
                    if (NeedsClaim(step)) return "Step '" + step.Name + "' must be claimed before it is signed off.";
                    var checklist = First(c.S, step, "SPFObjectWorkflowStepWorkflowStepChkLst");
                    if (IsTrue(step.Get("ISPFWorkflowStep", "SPFStepCompChkListInd")) && checklist != null && First(c.S, checklist, "SPFWorkflowStepChkLstCompletedBy") == null)
                        return "The checklist of step '" + step.Name + "' must be completed first.";
                    return null;
                case "claimstep":
                    return NeedsClaim(step) ? null : "Step '" + step.Name + "' does not need to be claimed.";
                case "unclaim":
                    return IsTrue(step.Get("ISPFObjectWorkflowStep", "SPFStepClaimedInd")) && First(c.S, step, "SPFOriginalWFStepStepRecipient") != null
                        ? null : "Step '" + step.Name + "' is not claimed.";
                default:
                    if (NeedsClaim(step)) return "Step '" + step.Name + "' must be claimed before it is rejected.";
                    if (IsTrue(StepClass(c.S, step)?.Get("ISPFStepDefClass", "SPFPreventRejectInd")) || First(c.S, step, "SPFWorkflowStepFailureStep") == null)
                        return "Step '" + step.Name + "' cannot be rejected.";
                    return null;
            }
        }

        /// <summary>
        /// ReassignStep: the step (Object) goes to the users and roles of Objects instead of its
        /// recipients; unclaimed again. Refused for a step that has ended or when nobody is named.
        /// </summary>
        static void ReassignStep(Ctx c)
        {
            var step = c.S.Find((c.Query.SelectSingleNode("Object") as XmlElement)?.GetAttribute("OBID"));
            var to = c.Query.SelectNodes("Objects/Object").Cast<XmlElement>().Select(e => c.S.Find(e.GetAttribute("OBID")))
                .Where(o => o != null && (o.Ifaces.ContainsKey("ISPFLoginUser") || o.Ifaces.ContainsKey("ISPFRole"))).ToList();
            string refusal = step == null ? "ReassignStep names no step." : StepRefusal(c, step);
            if (refusal == null && to.Count == 0) refusal = "Nobody to reassign step '" + step.Name + "' to.";
            if (refusal != null) { c.Failure(7311, refusal, null); return; }
            var ch = new WfChanges();
            foreach (var r in Related(c.S, step, "SPFWorkflowStepStepRecipient", true).Concat(Related(c.S, step, "SPFOriginalWFStepStepRecipient", true)).ToList())
                WfDrop(c, ch, new[] { r });
            var reason = c.S.ByUID("RFR_W");
            foreach (var who in to)
            {
                var recipient = WfNew(c, ch, "SPFWorkflowStepRecipient", who.Name + "_W", "ISPFWorkflowStepRecipient", "ISPFRecipient");
                recipient.Set("ISPFWorkflowStepRecipient", "SPFWFSRActionInBox", "True");
                recipient.Set("ISPFRecipient", "SPFRecipientFormat", "");
                WfRel(c, ch, "SPFWorkflowStepStepRecipient", step, recipient);
                WfRel(c, ch, who.Ifaces.ContainsKey("ISPFRole") ? "SPFRecipientRole" : "SPFRecipientUser", recipient, who);
                if (reason != null) WfRel(c, ch, "SPFRecipientRFR", recipient, reason);
            }
            step.Set("ISPFObjectWorkflowStep", "SPFStepClaimedInd", "False");
            ch.Touch(step);
            ch.Reply(c);
        }

        // ---- pause, resume, delete ----

        /// <summary>PutWorkflowOnHold and TakeWorkflowOffHold: the running workflow of the item (Objects).</summary>
        static void Hold(Ctx c, bool hold)
        {
            var item = c.NamedObjects(true).FirstOrDefault();
            var workflow = ActiveWorkflow(c.S, item);
            string refusal = workflow == null ? "'" + item?.Name + "' is not in a running workflow."
                : IsTrue(workflow.Get("ISPFObjectWorkflow", "SPFWorkflowOnHoldInd")) == hold ? "The workflow of '" + item.Name + "' is " + (hold ? "already paused." : "not paused.") : null;
            if (refusal != null) { c.Failure(7312, refusal, null); return; }
            var ch = new WfChanges();
            workflow.Set("ISPFObjectWorkflow", "SPFWorkflowOnHoldInd", hold.ToString());
            ch.Touch(workflow);
            ch.Reply(c);
        }

        /// <summary>DeleteWorkflow: the running workflow of the item (OBID) goes, with its steps, recipients and checklists.</summary>
        static void DeleteWorkflow(Ctx c)
        {
            var item = c.S.Find(c.Text("OBID"));
            var workflow = ActiveWorkflow(c.S, item);
            if (workflow == null) { c.Failure(7313, "'" + (item?.Name ?? c.Text("OBID")) + "' is not in a running workflow.", null); return; }
            var ch = new WfChanges();
            var steps = Related(c.S, workflow, "SPFWorkflowWorkflowStep", true);
            var owned = steps.SelectMany(s => Related(c.S, s, "SPFWorkflowStepStepRecipient", true).Concat(Related(c.S, s, "SPFOriginalWFStepStepRecipient", true))).ToList();
            foreach (var list in steps.SelectMany(s => Related(c.S, s, "SPFObjectWorkflowStepWorkflowStepChkLst", true)).ToList())
            {
                owned.AddRange(Related(c.S, list, "SPFWrkFlwCheckListCheckListItem", true));
                owned.Add(list);
            }
            SetActiveCount(ch, item, -1);
            WfDrop(c, ch, owned.Concat(steps).Concat(new[] { workflow }));
            ch.Reply(c);
        }
    }
}
