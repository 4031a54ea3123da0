/*
 * Drives the running web application over HTTP to check its workflow features. One test reads the
 * template lookups as an administrator. One takes a single workflow on item IPL_Housing_1 from
 * attachment through checklist, claim, rejection, reassignment, pause, resume and update to
 * deletion. One checks that disallowed actions are refused or leave the workflow unchanged. Each
 * test gets browsers from LogIn, which logs in and selects "Factory A", so every later call runs
 * in a session with a current factory. All tests share one application from the "web" collection
 * fixture and run one after another, so server data changed by one test is still there for the
 * next.
 */
using System;
using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace RENVATECWeb.Tests
{
    /// <summary>Workflow templates with their lookups, and workflows at run time.</summary>
    [Collection("web")]
    public class WorkflowTests
    {
        private readonly WebApp app;

        /// <summary>
        /// xUnit passes the one WebApp of the "web" collection, so the application is started once
        /// for all tests in that collection rather than once per test.
        /// </summary>
        public WorkflowTests(WebApp app)
        {
            this.app = app;
        }

        /// <summary>
        /// Reads one property, "Name" by default, of each element as a string; for example
        /// [{"Name":"I"},{"Name":"W"}] gives ["I","W"], and an element without the property gives
        /// null.
        /// </summary>
        private static string[] Values(System.Collections.Generic.IEnumerable<JToken> list, string property = "Name") => list.Select(p => (string)p[property]).ToArray();

        /// <summary>
        /// The user name doubles as the password, and each call makes a new Browser with its own
        /// cookies, so admin and operator in one test keep separate sessions.
        /// </summary>
        private Browser LogIn(string user)
        {
            var browser = new Browser(app);
            // The login answer itself is not inspected; only the factory selection that follows is
            // asserted.
            browser.Login(user, user);
            Assert.True((bool)browser.Get("SetCurrentFactory", ("factoryName", "Factory A")));
            return browser;
        }

        /// <summary>
        /// The server's Message becomes the assertion text, so a failed step shows the server's own
        /// reason.
        /// </summary>
        private static void Succeeds(JToken result) => Assert.True((bool)result["IsSuccess"], (string)result["Message"]);

        [Fact]
        public void TheTemplateLookupsListTheTemplatesAndWhatTheyAreMadeOf()
        {
            Browser admin = LogIn("admin");
            // Single fails the test if the UID is missing or listed twice, not only if the type
            // differs.
            Assert.Equal("IMMSMachine", (string)admin.Get("GetWorkflowTemplates").Single(t => (string)t["UID"] == "WFT_Calibration")["TemplateTypeUID"]);
            JToken steps = admin.Get("GetWorkflowTemplateStepsbyUID", ("templateUID", "WFT_Release"));
            // Each step becomes Name:StepOrder:ChecklistUID, and a step without a checklist gives
            // an empty last part, as in "Release:2:"; Assert.Equal on sequences also checks the
            // order in which the server lists the steps.
            Assert.Equal(new[] { "Review:1:CHK_Release", "Release:2:", "Inform:3:" }, steps.Select(s => s["Name"] + ":" + s["StepOrder"] + ":" + s["ChecklistUID"]));
            Assert.Equal("SST_Rejected", (string)steps[1]["RejectStatusUID"]);
            JToken definition = admin.Get("GetWorkflowStepDefinitions").Single(d => (string)d["UID"] == "SDF_Calibrate");
            Assert.Equal(new[] { "SCL_Work", "APP_Calibrator" }, new[] { (string)definition["StepClassUID"], (string)definition["StepApplicationUID"] });
            // These lookups are sorted before comparing, so only their contents are checked, not
            // the server's order.
            Assert.Equal(new[] { "Calibrator", "Report viewer" }, Values(admin.Get("GetWorkflowStepApplications")).OrderBy(n => n));
            Assert.Equal(new[] { "IMMSExternalProductRevision", "IMMSInspectionPlan", "IMMSMachine" }, Values(admin.Get("GetWorkflowTemplateTypes"), "UID").OrderBy(n => n));
            Assert.Equal(new[] { "I", "P", "W" }, Values(admin.Get("GetWorkflowStepTypes")).OrderBy(n => n));
            Assert.Equal(new[] { "Accepted", "Rejected" }, Values(admin.Get("GetWorkflowTemplateStepStatuses")).OrderBy(n => n));
            Assert.Equal(new[] { "CHK_Calibration", "CHK_Release" }, Values(admin.Get("GetWorkflowChecklists"), "UID").OrderBy(n => n));
            Assert.Equal(".pdf;.txt", (string)admin.Get("GetWorkflowChecklistItems").Single(i => (string)i["UID"] == "CHI_Report")["FileUploadExtension"]);
            JToken info = admin.Get("GetWorkflowStepClasses").Single(c => (string)c["UID"] == "SCL_Info");
            Assert.Equal(new object[] { "STT_I", true }, new object[] { (string)info["StepTypeUID"], (bool)info["PreventStepRejection"] });
            // Each link is written as LinkedToStepUID>AcceptStepUID; Contains checks only that
            // this one link exists among any others.
            Assert.Contains("WFS_Review>WFS_Release", admin.Get("GetWorkflowAcceptSteps").Select(s => s["LinkedToStepUID"] + ">" + s["AcceptStepUID"]));
            Assert.Contains("WFS_Release>WFS_Review", admin.Get("GetWorkflowRejectSteps").Select(s => s["LinkedToStepUID"] + ">" + s["RejectStepUID"]));
            Assert.Equal(new[] { "EML_Action", "EML_Reject", "EML_SignOff" }, Values(admin.Get("GetWorkflowEmailDefinitions"), "UID").OrderBy(n => n));
            Assert.Equal(new[] { "I", "W" }, Values(admin.Get("GetWorkflowReceiptReasons")).OrderBy(n => n));
            JToken recipient = admin.Get("GetWorkflowRecipients").Single(r => (string)r["UID"] == "REC_Release");
            Assert.Equal(new[] { "WFS_Release", "ROLE_Admin", "RFR_W" }, new[] { (string)recipient["TemplateStepUID"], (string)recipient["SpfUserUID"], (string)recipient["ReasonForReceiptUID"] });
        }

        [Fact]
        public void AWorkflowIsAttachedWorkedThroughPausedUpdatedAndDeleted()
        {
            Browser admin = LogIn("admin"), worker = LogIn("operator");
            // Attached with its first step given to the operator instead of the template's recipient.
            Assert.Equal(new[] { "WFT_Release" }, Values(admin.Get("GetObjWorkflowTemplates", ("objUid", "IPL_Housing_1")), "UID"));
            // Each entry of reassignedStepsJson pairs a template step with a user,
            // "stepUID,userUID"; here WFS_Review goes to USR_operator instead of its template
            // recipient.
            Succeeds(admin.Get("AttachWorkflowToObject", ("objUid", "IPL_Housing_1"), ("workflowTemplateUid", "WFT_Release"), ("reassignedStepsJson", "[\"WFS_Review,USR_operator\"]")));
            Assert.True((bool)admin.Get("IsObjectInWorkflow", ("objectUid", "IPL_Housing_1")));
            Assert.True((bool)admin.Get("GetObjWorkflowIsActive", ("objUid", "IPL_Housing_1")));
            string workflow = (string)admin.Get("GetWorkflows").Single(w => (string)w["RENVATECWorkflowObjectUid"] == "IPL_Housing_1")["UID"];
            JToken steps = admin.Get("GetActiveWorkflowSteps", ("objUid", "IPL_Housing_1"));
            // The expected values show the first step at status 1 held by the operator, the rest
            // at 0, and the role recipient of Release listed with a leading asterisk.
            Assert.Equal(new[] { "Review:operator:1", "Release:*RENVATECAdministrator:0", "Inform:operator:0" },
                steps.Select(s => s["Name"] + ":" + s["RENVATECWorkflowStepUserName"] + ":" + s["RENVATECWorkflowStepStatus"]));
            // Step UIDs are taken by position, which relies on the order asserted just above.
            string review = (string)steps[0]["UID"], release = (string)steps[1]["UID"];
            Assert.Equal("Report viewer", (string)admin.Get("GetWorkflowStepApplication", ("workflowStepUid", review))["Name"]);

            // The operator's task has a checklist: it is filled in, then the step goes forward.
            Assert.Equal("Housing plan/B,1", (string)worker.Get("GetMyWorkflowSteps").Single(s => (string)s["UID"] == review)["SourceObjectName"]);
            Assert.Equal(new[] { 3, 4 }, worker.Get("GetActionsForMyTask", ("workflowStepUid", review)).Select(a => (int)a["ActionType"]));
            Assert.Equal(new[] { "Drawing checked", "Sample measured" }, Values(worker.Get("GetWorkflowChecklistItems", ("workflowStepUid", review))));
            // Builds the save payload from the items as currently read, keeping UID and Name and
            // setting ItemValue to the string "True" with comment "ok"; Get escapes the resulting
            // JSON into the query string.
            var ticks = new JArray(worker.Get("GetWorkflowChecklistItems", ("workflowStepUid", review)).Select(i => new JObject { ["UID"] = i["UID"], ["Name"] = i["Name"], ["ItemValue"] = "True", ["ItemComments"] = "ok" }));
            Succeeds(worker.Get("SaveWorkflowChecklistItems", ("checklistItemsJson", ticks.ToString()), ("workflowStepUid", review)));
            Assert.Equal(new[] { "True", "True" }, Values(worker.Get("GetWorkflowChecklistItems", ("workflowStepUid", review)), "ItemValue"));
            // The message "checked" travels with the step; after the later rejection it shows as
            // the previous-step message of Release.
            Succeeds(worker.Get("PerformWorkflowStep", ("workflowStepUid", review), ("workflowStepActionType", 0), ("pstrMsgToNextStep", "checked")));

            // The approval goes to a role: one administrator claims it, then rejects it back to the review.
            Assert.Contains(release, Values(admin.Get("GetMyWorkflowSteps"), "UID"));
            // Before the claim the administrator is offered actions 1 and 2; performing action 1
            // turns the list into 0 and 2, as the next assertions check.
            Assert.Equal(new[] { 1, 2 }, admin.Get("GetActionsForMyTask", ("workflowStepUid", release)).Select(a => (int)a["ActionType"]));
            Succeeds(admin.Get("PerformWorkflowStep", ("workflowStepUid", release), ("workflowStepActionType", 1), ("pstrMsgToNextStep", "")));
            Assert.Equal(new[] { 0, 2 }, admin.Get("GetActionsForMyTask", ("workflowStepUid", release)).Select(a => (int)a["ActionType"]));
            Succeeds(admin.Get("PerformWorkflowStep", ("workflowStepUid", release), ("workflowStepActionType", 2), ("pstrMsgToNextStep", "redo")));
            JToken again = admin.Get("GetWorkflowSteps", ("workflowUid", workflow));
            // After the reject with "redo", the first two steps read "1:redo" for Review, active
            // again, and "0:checked" for Release, which keeps the message Review sent it.
            Assert.Equal(new[] { "1:redo", "0:checked" }, again.Take(2).Select(s => s["RENVATECWorkflowStepStatus"] + ":" + s["PreviousStepMessage"]));

            // The operator hands the review back over to the administrator.
            Succeeds(worker.Get("ReassignWorkflowStep", ("workflowStepUid", review), ("userUID", "USR_admin"), ("roleUID", "")));
            // With an empty roleUID the step goes to the user alone, so it leaves the operator's
            // task list and appears in the administrator's.
            Assert.DoesNotContain(review, Values(worker.Get("GetMyWorkflowSteps"), "UID"));
            Assert.Contains(review, Values(admin.Get("GetMyWorkflowSteps"), "UID"));

            // Paused (the current status is passed), it leaves the tasks; resumed, it comes back.
            Succeeds(admin.Get("PauseResumeWorkflow", ("workflowUid", workflow), ("workflowObjectUid", "IPL_Housing_1"), ("workflowStatus", 0)));
            // The pause call passes status 0 and the resume call passes 2; in between, IsPaused is
            // set and the review step is missing from the administrator's tasks.
            Assert.True((bool)admin.Get("GetWorkflows").Single(w => (string)w["UID"] == workflow)["IsPaused"]);
            Assert.DoesNotContain(review, Values(admin.Get("GetMyWorkflowSteps"), "UID"));
            Succeeds(admin.Get("PauseResumeWorkflow", ("workflowUid", workflow), ("workflowObjectUid", "IPL_Housing_1"), ("workflowStatus", 2)));
            Assert.Contains(review, Values(admin.Get("GetMyWorkflowSteps"), "UID"));

            // Updated: the workflow's name, the step's target date and comment flag.
            JObject step = (JObject)again[0];
            // The step object is the review step as read after the rejection; only these two
            // fields change, and the rest is sent back as read.
            step["StepTargetDate"] = "2030-01-31T00:00:00Z";
            step["StepCommentRequired"] = true;
            Succeeds(admin.Get("UpdateWorkflow", ("workflowJson", new JObject { ["UID"] = workflow, ["Name"] = "Plan release" }.ToString()), ("workflowStepJson", step.ToString())));
            JToken updated = admin.Get("GetWorkflows").Single(w => (string)w["UID"] == workflow);
            Assert.Equal("Plan release", (string)updated["Name"]);
            // The date is converted to UTC before comparing, so "2030-01-31T00:00:00Z" equals new
            // DateTime(2030, 1, 31) whatever local time zone Json.NET parsed it into; DateTime
            // equality ignores Kind.
            Assert.Equal(new object[] { new DateTime(2030, 1, 31), true },
                new object[] { ((DateTime)updated["CurrentRENVATECWorkflowStep"]["StepTargetDate"]).ToUniversalTime(), (bool)updated["CurrentRENVATECWorkflowStep"]["StepCommentRequired"] });

            // After deletion the item is free again and the workflow no longer listed, which the
            // last two assertions check.
            Succeeds(admin.Get("DeleteWorkflow", ("workflowUid", workflow), ("workflowObjectUid", "IPL_Housing_1")));
            Assert.False((bool)admin.Get("IsObjectInWorkflow", ("objectUid", "IPL_Housing_1")));
            Assert.DoesNotContain(workflow, Values(admin.Get("GetWorkflows"), "UID"));
        }

        [Fact]
        public void AnActionAStepDoesNotAllowIsRefusedOrIgnored()
        {
            // This test works on data that already exists on the server: workflow
            // WF_HousingB_Release with step WS_HB_Review, and item IPL_Shaft_1 with a running
            // workflow.
            Browser admin = LogIn("admin");
            // The review step (a work step with nowhere to go back to) cannot be rejected: the server's refusal is the answer.
            JToken refused = admin.Get("PerformWorkflowStep", ("workflowStepUid", "WS_HB_Review"), ("workflowStepActionType", 2), ("pstrMsgToNextStep", ""));
            // The refusal comes back as a normal answer with IsSuccess false; an error status
            // would have made Get throw instead.
            Assert.False((bool)refused["IsSuccess"]);
            Assert.Equal("Step 'Review' cannot be rejected.", (string)refused["Message"]);
            // An action the server has no method for (the checklist action) is not sent at all.
            Succeeds(admin.Get("PerformWorkflowStep", ("workflowStepUid", "WS_HB_Review"), ("workflowStepActionType", 3), ("pstrMsgToNextStep", "")));
            // A second workflow is not attached to an item that has one running.
            JToken twice = admin.Get("AttachWorkflowToObject", ("objUid", "IPL_Shaft_1"), ("workflowTemplateUid", "WFT_Release"), ("reassignedStepsJson", "[]"));
            // Only the message is asserted here, not IsSuccess.
            Assert.Equal("'Shaft plan' is already in a workflow.", (string)twice["Message"]);
            // The first two steps are still at statuses 1 and 0, showing that neither the refused
            // rejection nor the action 3 call moved the workflow.
            Assert.Equal(new[] { 1, 0 }, admin.Get("GetWorkflowSteps", ("workflowUid", "WF_HousingB_Release")).Take(2).Select(s => (int)s["RENVATECWorkflowStepStatus"]));
        }
    }
}
