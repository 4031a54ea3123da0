/*
 * Runs the web application's Breeze API through a Browser logged in to the WebApp fixture shared
 * by the web collection, checking factory and machine queries, program paging, files and
 * relations, and users, roles and factory restrictions. Open logs in and makes Factory A current,
 * as the client does before it asks for factory data. Where a test changes seeded data it changes
 * it back (machines moved back, relations removed, roles and factories rewritten), because the
 * other tests of the collection run against the same application and data. Of reduces a list to
 * the sorted values of one property, so the order of the reply does not matter.
 */
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace RENVATECWeb.Tests
{
    /// <summary>Factories and machines, measurement routines, users and roles.</summary>
    [Collection("web")]
    public class FactoryProgramUserTests
    {
        /// <summary>
        /// The collection's fixture, one running application shared by all its tests.
        /// </summary>
        private readonly WebApp app;

        public FactoryProgramUserTests(WebApp app)
        {
            this.app = app;
        }

        /// <summary>
        /// Projects each entry's property, UID by default, to a string and sorts, so expected
        /// arrays are written in sorted order.
        /// </summary>
        private static string[] Of(JToken list, string property = "UID") => list.Select(p => (string)p[property]).OrderBy(n => n).ToArray();

        /// <summary>Logs in as the client does: the factory list, the current factory and its data.</summary>
        private Browser Open()
        {
            var browser = new Browser(app);
            browser.Login();
            // The factory list is fetched before the current factory is set by name, following the
            // client's order.
            browser.Get("GetFactories");
            Assert.True((bool)browser.Get("SetCurrentFactory", ("factoryName", "Factory A")));
            // Factory A's UID is FAC_A in the seeded data.
            Assert.Equal("Factory A", (string)browser.Get("RefreshFactoryData", ("factoryUID", "FAC_A"), ("isRefreshStatus", false))["Name"]);
            return browser;
        }

        [Fact]
        public void FactoriesTreesMachinesCategoriesCurrenciesAndCalibrationTasks()
        {
            var browser = Open();
            Assert.Equal(new[] { "Factory A", "Factory B" }, Of(browser.Get("GetFactories"), "Name"));
            // GetSubFactories returns only the direct child SUB_A1 of FAC_A; the tree call from
            // SUB_A1 returns the level below it.
            Assert.Equal(new[] { "SUB_A1" }, Of(browser.Get("GetSubFactories", ("factoryUid", "FAC_A"))));
            Assert.Equal(new[] { "SUB_A1a" }, Of(browser.Get("GetSubFactoriesTree", ("factoryUid", "FAC_A"), ("subFactoryUid", "SUB_A1"), ("isGetFromDB", true))));
            // For MAC_4 the tree lists each sub-factory between its factory and the machine, here
            // two levels deep.
            Assert.Equal(new[] { "SUB_A1", "SUB_A1a" }, Of(browser.Get("GetSubFactoryTreeByMachine", ("machineUid", "MAC_4"))));
            // The whole tree of FAC_A, sub-factories included, yields four machines.
            Assert.Equal(new[] { "CMM-01", "CMM-02", "CMM-03", "Gauge-01" }, Of(browser.Get("GetMachinesInFactoryTree", ("factoryUid", "FAC_A")), "Name"));

            Assert.Equal(new[] { "PRG_1" }, Of(browser.Get("GetMachineData", ("factoryUID", "FAC_A"), ("machineUID", "MAC_1"))));
            // MAC_X does not exist; the batch query passes over it and returns the programs of the
            // two known machines.
            string machines = new JArray(new JObject { ["UID"] = "MAC_1" }, new JObject { ["UID"] = "MAC_2" }, new JObject { ["UID"] = "MAC_X" }).ToString();
            Assert.Equal(new[] { "PRG_1", "PRG_2" }, Of(browser.Get("GetMachinesData", ("factoryUID", "FAC_A"), ("machinesJson", machines))));
            // A single unknown machine gives JSON null rather than an empty list.
            Assert.Equal(JTokenType.Null, browser.Get("GetMachineData", ("factoryUID", "FAC_A"), ("machineUID", "MAC_X")).Type);

            // A machine with a client linked in is in use and stays; another moves to Factory B and back.
            Assert.False((bool)browser.Get("RelocateMachineToFactory", ("machineUid", "MAC_1"), ("factoryUid", "FAC_B"), ("newMachineName", "CMM-01"))["IsSuccess"]);
            // MAC_3 has no client linked, so it can move and take a new name; it then appears in
            // Factory B as Gauge-B.
            Assert.True((bool)browser.Get("RelocateMachineToFactory", ("machineUid", "MAC_3"), ("factoryUid", "FAC_B"), ("newMachineName", "Gauge-B"))["IsSuccess"]);
            Assert.Equal(new[] { "CMM-B1", "Gauge-B" }, Of(browser.Get("GetMachinesInFactoryTree", ("factoryUid", "FAC_B")), "Name"));
            // Moving it back under SUB_A1 with its old name restores the seeded layout.
            Assert.True((bool)browser.Get("RelocateMachineToFactory", ("machineUid", "MAC_3"), ("factoryUid", "SUB_A1"), ("newMachineName", "Gauge-01"))["IsSuccess"]);
            // Only MAC_2 and MAC_3 are compared, so the other machines of FAC_A do not affect this
            // check.
            Assert.Equal(new[] { "MAC_2", "MAC_3" }, Of(browser.Get("GetMachinesInFactoryTree", ("factoryUid", "FAC_A"))).Where(m => m == "MAC_2" || m == "MAC_3"));
            // A new session that moved a machine reads its new place at once, under a sub-factory
            // that its session may have read and let go, in each of three sessions.
            for (int round = 0; round < 3; round++)
            {
                // Each round opens a new session and reads MAC_3's place before moving it, so a
                // sub-factory tree the session has already read must not hide the move.
                var mover = Open();
                Assert.Equal(new[] { "SUB_A1" }, Of(mover.Get("GetSubFactoryTreeByMachine", ("machineUid", "MAC_3"))));
                Assert.True((bool)mover.Get("RelocateMachineToFactory", ("machineUid", "MAC_3"), ("factoryUid", "SUB_A1a"), ("newMachineName", ""))["IsSuccess"]);
                Assert.Equal(new[] { "SUB_A1", "SUB_A1a" }, Of(mover.Get("GetSubFactoryTreeByMachine", ("machineUid", "MAC_3"))));
                // Moved back, so the next round and the other tests start with MAC_3 under SUB_A1.
                Assert.True((bool)mover.Get("RelocateMachineToFactory", ("machineUid", "MAC_3"), ("factoryUid", "SUB_A1"), ("newMachineName", ""))["IsSuccess"]);
                Assert.Equal(new[] { "SUB_A1" }, Of(mover.Get("GetSubFactoryTreeByMachine", ("machineUid", "MAC_3"))));
            }
            // Relocating an unknown machine reports failure instead of throwing.
            Assert.False((bool)browser.Get("RelocateMachineToFactory", ("machineUid", "MAC_X"), ("factoryUid", "FAC_A"), ("newMachineName", "x"))["IsSuccess"]);

            // Each list begins with an empty entry ahead of its values.
            Assert.Equal(new[] { "", "CMM", "Gauge" }, browser.Get("GetMachineCategories").ToObject<string[]>());
            Assert.Equal(new[] { "", "Bridge", "Gantry" }, browser.Get("GetMachineCategoryTypes", ("categoryName", "CMM")).ToObject<string[]>());
            // An unknown category gives an empty list, without the empty entry.
            Assert.Empty(browser.Get("GetMachineCategoryTypes", ("categoryName", "Nope")));
            Assert.Equal(new[] { "", "CNY", "EUR", "USD" }, browser.Get("GetFactoryProductionCurrencyList").ToObject<string[]>());

            JToken task = browser.Get("GetMachineCalibrationTask", ("machineUid", "MAC_1"));
            // MAC_1's calibration task links a user, a role and a workflow template by UID.
            Assert.Equal(new[] { "USR_operator", "ROLE_Author", "WFT_Calibration" }, new[] { (string)task["RENVATECUserUID"], (string)task["RENVATECRoleUID"], (string)task["WorkflowTemplateUID"] });
            Assert.Equal(30, (int)task["RENVATECSchedulerTaskFrequency"]);
            // An unknown machine has no task and gives null.
            Assert.Equal(JTokenType.Null, browser.Get("GetMachineCalibrationTask", ("machineUid", "MAC_X")).Type);
            Assert.True((bool)browser.Get("IsMachineCreatedCalibrationTask", ("machineUid", "MAC_2")));
            Assert.False((bool)browser.Get("IsMachineCreatedCalibrationTask", ("machineUid", "MAC_3")));
        }

        [Fact]
        public void ProgramsPagedReadWrittenRelatedScheduledDownloadedAndPushed()
        {
            var browser = Open();
            // With one program per page and pages counted from 1, page 2 holds PRG_2, whose Note
            // reads 2.
            JToken page = browser.Get("GetFactoryPrograms", ("factoryUID", "FAC_A"), ("displayCount", 1), ("pageIndex", 2), ("keyword", ""));
            Assert.Equal(new[] { "PRG_2:2" }, page.Select(p => p["UID"] + ":" + p["Note"]));
            // The upper-case keyword SHAFT matches the program named Shaft check, so the search
            // ignores case.
            Assert.Equal(new[] { "PRG_2" }, Of(browser.Get("GetFactoryPrograms", ("factoryUID", "FAC_A"), ("displayCount", 5), ("pageIndex", 1), ("keyword", "SHAFT"))));
            // No match gives null, not an empty array.
            Assert.Equal(JTokenType.Null, browser.Get("GetFactoryPrograms", ("factoryUID", "FAC_A"), ("displayCount", 5), ("pageIndex", 1), ("keyword", "none")).Type);

            // A program can be found by name and version instead of UID.
            Assert.Equal("PRG_2", (string)browser.Get("GetProgramData", ("programUidOrName", "Shaft check"), ("programVersion", "2"))["UID"]);
            Assert.Equal(JTokenType.Null, browser.Get("GetProgramData", ("programUidOrName", "PRG_X"), ("programVersion", "")).Type);

            // A second program on a machine that runs one, read back at once, then taken off.
            Assert.True((bool)browser.Get("SetProgramMachineRel", ("programUID", "PRG_2"), ("machineUID", "MAC_1"))["IsSuccess"]);
            // The new relation shows in the machine's data at once.
            Assert.Equal(new[] { "PRG_1", "PRG_2" }, Of(browser.Get("GetMachineData", ("factoryUID", "FAC_A"), ("machineUID", "MAC_1"))));
            // isAddRelationship false removes that same relation, leaving MAC_1 with its one
            // program.
            Assert.True((bool)browser.Get("SetProgramMachineRel", ("programUID", "PRG_2"), ("machineUID", "MAC_1"), ("isAddRelationship", false))["IsSuccess"]);
            Assert.Equal(new[] { "PRG_1" }, Of(browser.Get("GetMachineData", ("factoryUID", "FAC_A"), ("machineUID", "MAC_1"))));

            Assert.Equal(1, (int)browser.Get("GetProgramScheduler")["RENVATECSchedulerTaskFrequency"]);
            // An unknown program has no terminated files: an empty list, not null.
            Assert.Empty(browser.Get("GetProgramTerminatedFiles", ("programUID", "PRG_X")));

            // The reply is an array of strings holding a success flag at index 0 and, at index 2,
            // a path ending in the program's file name.
            string[] download = browser.Get("DownloadProgram", ("programUID", "PRG_1"), ("machineUID", "MAC_1")).ToObject<string[]>();
            Assert.Equal("True", download[0]);
            Assert.EndsWith("housing.prg", download[2]);
            // The program's files are written to a folder under the SPA project's Uploads, whose
            // path comes back in Message.
            JToken files = browser.Get("DownloadProgramFiles", ("programUID", "PRG_1"));
            Assert.True((bool)files["IsSuccess"]);
            Assert.StartsWith(Path.Combine(WebApp.Root, "RENVATECSpaControllers", "src", "Uploads"), (string)files["Message"]);
            Assert.Equal("MOVE X10 Y20\nMEASURE CIRCLE D=12.5\n", File.ReadAllText(Path.Combine((string)files["Message"], "housing.prg")));
            // Deleted so that repeated runs do not pile up copies.
            Directory.Delete((string)files["Message"], true);

            Assert.True((bool)browser.Get("PushProgram", ("programUID", "PRG_1"))["IsSuccess"]);
            Assert.True((bool)browser.Get("PushPrograms")["IsSuccess"]);

            // The program's factories written and read back, then put back.
            string Factories(params string[] uids) => new JArray(uids.Select(u => new JObject { ["UID"] = u })).ToString();
            // Sends PRG_1 with empty file lists and the given factories, so only its factory
            // relations change.
            JToken SetFactories(string restore, params string[] uids) => browser.Get("SetProgramData", ("programUID", "PRG_1"), ("programsFilesJson", "[]"), ("restoreFilesJson", restore), ("facotoriesJson", Factories(uids)));
            Assert.True((bool)SetFactories("[]", "FAC_A", "FAC_B")["IsSuccess"]);
            Assert.Equal(new[] { "FAC_A", "FAC_B" }, Of(browser.Get("GetProgramData", ("programUidOrName", "PRG_1"), ("programVersion", ""))["RENVATECFactoryProgramRels"], "RENVATECFactoryUID"));
            // Writing FAC_A alone drops FAC_B, so the relation list is replaced rather than added
            // to.
            Assert.True((bool)SetFactories("[]", "FAC_A")["IsSuccess"]);
            Assert.Equal(new[] { "FAC_A" }, Of(browser.Get("GetProgramData", ("programUidOrName", "PRG_1"), ("programVersion", ""))["RENVATECFactoryProgramRels"], "RENVATECFactoryUID"));

            // An uploaded file attached to a program (its role written as the role's id) is found by its role.
            string path = (string)SaveAndUploadTests.Upload(browser, "Upload", "Filedata", "extra.prg")["path"];
            // Writes PRG_2's file list as given, with the same two factories on every call.
            JToken SetFiles(JArray list) => browser.Get("SetProgramData", ("programUID", "PRG_2"), ("programsFilesJson", list.ToString()), ("restoreFilesJson", "[]"), ("facotoriesJson", Factories("FAC_A", "FAC_B")));
            // shaft.prg is an existing file of PRG_2, marked not new so it is kept as it is.
            var shaft = new JObject { ["FileName"] = "shaft.prg", ["IsNew"] = false };
            // The new entry points at the server path the upload returned.
            Assert.True((bool)SetFiles(new JArray(shaft, new JObject { ["FileName"] = "extra.prg", ["IsNew"] = true, ["FilePathOnRENVATECServer"] = path }))["IsSuccess"]);
            Assert.Equal(new[] { "extra.prg", "shaft.prg" }, Of(browser.Get("GetProgramData", ("programUidOrName", "PRG_2"), ("programVersion", ""))["RENVATECFiles"], "FileName"));
            // Leaving extra.prg out of the list removes it from the program, which leaves only
            // shaft.prg.
            Assert.True((bool)SetFiles(new JArray(shaft))["IsSuccess"]);
            Assert.Equal(new[] { "shaft.prg" }, Of(browser.Get("GetProgramData", ("programUidOrName", "PRG_2"), ("programVersion", ""))["RENVATECFiles"], "FileName"));
        }

        [Fact]
        public void UsersRolesFactoryRestrictionAndWorkflowUsersAndRoles()
        {
            var browser = Open();
            Assert.Equal(new[] { "admin", "operator" }, Of(browser.Get("GetUsers"), "SPFLoginName"));
            Assert.Equal(new[] { "admin" }, Of(browser.Get("GetUsersByRole", ("roleName", "RENVATECAdministrator")), "SPFLoginName"));
            // The list mixes a *-prefixed role name with login names: the viewer role brings in
            // both users, admin counts once, and nobody matches no one and adds nothing.
            Assert.Equal(new[] { "admin", "operator" }, Of(browser.Get("GetUsersByUserRoles", ("userRoles", "*RENVATECViewerRole, admin, nobody")), "SPFLoginName"));
            // Users are found by login name as well as by UID.
            Assert.Equal("operator@example.com", (string)browser.Get("GetUserData", ("userUidOrName", "operator"))["SPFEmailAddress"]);
            Assert.Equal(JTokenType.Null, browser.Get("GetUserData", ("userUidOrName", "USR_X")).Type);

            string roles = Of(browser.Get("GetRENVATECRoles"), "Name").Aggregate((a, b) => a + "," + b);
            Assert.Equal("RENVATECAdministrator,RENVATECAuthoringRole,RENVATECViewerRole", roles);
            Assert.Equal(new[] { "ROLE_Viewer" }, Of(browser.Get("GetUserRENVATECRoles", ("userUid", "USR_operator"))));
            // An empty user UID gives an empty list.
            Assert.Empty(browser.Get("GetUserRENVATECRoles", ("userUid", "")));

            // Roles written and read back, then put back.
            string Json(params string[] uids) => new JArray(uids.Select(u => new JObject { ["UID"] = u })).ToString();
            // The saved list replaces the user's roles, which adds ROLE_Author here.
            Assert.True((bool)browser.Get("SaveUserRENVATECRole", ("userUid", "USR_operator"), ("renvatecRoleJson", Json("ROLE_Viewer", "ROLE_Author")))["IsSuccess"]);
            Assert.Equal(new[] { "ROLE_Author", "ROLE_Viewer" }, Of(browser.Get("GetUserRENVATECRoles", ("userUid", "USR_operator"))));
            // Writes the single viewer role back.
            browser.Get("SaveUserRENVATECRole", ("userUid", "USR_operator"), ("renvatecRoleJson", Json("ROLE_Viewer")));
            Assert.Equal(new[] { "ROLE_Viewer" }, Of(browser.Get("GetUserRENVATECRoles", ("userUid", "USR_operator"))));

            // The operator restricted to Factory B (the user saved as the client saves it), read
            // back and seen at the operator's login; then unrestricted, which keeps no factory links.
            JToken Restrict(bool restricted, string factoryUid)
            {
                // Read fresh on each call; the array properties, the relation lists, are removed
                // so the save sends only the user's own fields.
                var user = (JObject)browser.Get("GetUserData", ("userUidOrName", "operator"));
                user.Properties().Where(p => p.Value.Type == JTokenType.Array).ToList().ForEach(p => p.Remove());
                user["RENVATECUserFactoryRestriction"] = restricted;
                // Posted as a Breeze save bundle with the entity marked Modified, the way the
                // client saves a user.
                browser.Post("SaveChanges", SaveAndUploadTests.Bundle("Modified", "RENVATECUser:#RENVATEC.Data", user));
                // The factory links are written apart from the restriction flag, after the user is
                // saved.
                Assert.True((bool)browser.Get("SaveUserFactoryRestrict", ("userUID", "USR_operator"), ("facotoriesJson", Json(factoryUid)))["IsSuccess"]);
                return browser.Get("GetUserData", ("userUidOrName", "operator"));
            }
            JToken operatorUser = Restrict(true, "FAC_B");
            Assert.True((bool)operatorUser["RENVATECUserFactoryRestriction"]);
            Assert.Equal("operator@example.com", (string)operatorUser["SPFEmailAddress"]);
            Assert.Equal(new[] { "FAC_B" }, Of(operatorUser["RENVATECUserFactoryRels"], "RENVATECFactoryUID"));
            var operatorBrowser = new Browser(app);
            operatorBrowser.Login("operator", "operator");
            // At login the restricted operator sees only Factory B.
            Assert.Equal(new[] { "Factory B" }, Of(operatorBrowser.Get("GetFactories"), "Name"));
            // Unrestricting leaves no factory links even though FAC_A is sent.
            Assert.Empty(Restrict(false, "FAC_A")["RENVATECUserFactoryRels"]);

            // An unknown user is passed over.
            Assert.True((bool)browser.Get("SaveUserFactoryRestrict", ("userUID", "USR_X"), ("facotoriesJson", Json("FAC_A")))["IsSuccess"]);

            // One list holds the role UIDs and the user UIDs together.
            Assert.Equal(new[] { "ROLE_Admin", "ROLE_Author", "ROLE_Viewer", "USR_admin", "USR_operator" }, Of(browser.Get("GetWorkflowUsersAndRoles")));
        }
    }
}
