// Stand-in for the SPF server: the RENVATEC server methods for factories, computed from the store.
// A factory (SPFPlant) holds sub-factories (RENVATECFactorySubFactories, then
// RENVATECSubFactorySubFactories) and machines (RENVATECFactoryMachines, RENVATECSubFactoryMachines).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace SPFServerStandIn
{
    static partial class Methods
    {
        static readonly Dictionary<string, Action<Ctx>> FactoryHandlers = new Dictionary<string, Action<Ctx>>(StringComparer.OrdinalIgnoreCase)
        {
            ["RENVATECGetAllMachinesInFactoryTrees"] = AllMachinesInFactoryTrees,
            // Sets the user's default query and create configuration (the roles sent with them are not kept).
            ["LoadConfigRoleSelectionData"] = c => c.S.DefaultConfigs[c.User.OBID] = (c.Text("QueryConfigs/Object/@OBID"), c.Text("CreateConfig/Object/@OBID")),
            ["RENVATECMoveMachine"] = MoveMachine,
            ["RENVATECFactoryGetRoutines"] = c => c.Container(c.S.ByUID(c.Text("FactoryUID")) is SpfObject f ? Related(c.S, f, "RENVATECFactoryPrograms", true) : new List<SpfObject>()),
            ["RENVATECRoutineGetTerminatedFiles"] = c => c.Container(TerminatedFiles(c.S, c.S.ByUID(c.Text("ProgramUID")))),
            ["RENVATECRoutineRestoreFiles"] = RestoreFiles,
            ["RunProgramDownloadTask"] = RunProgramDownloadTask,
            ["RENVATECGetUserRoles"] = c => c.Container(c.S.ByUID(c.Text("UserUID")) is SpfObject u ? RolesOf(c.S, u).Distinct() : new SpfObject[0]),
            ["RENVATECSetUserRoles"] = SetUserRoles,
            ["RENVATECGetUsersForRoleInConfig"] = UsersForRoleInConfig,
        };

        /// <summary>A factory or sub-factory with its sub-factories and machines below it, recursively.</summary>
        static TreeNode FactoryTree(Store s, SpfObject factory)
        {
            var node = new TreeNode { Obj = factory };
            bool plant = factory.ClassDef == "SPFPlant";
            foreach (var sub in Related(s, factory, plant ? "RENVATECFactorySubFactories" : "RENVATECSubFactorySubFactories", true))
                node.Children.Add(FactoryTree(s, sub));
            foreach (var machine in Related(s, factory, plant ? "RENVATECFactoryMachines" : "RENVATECSubFactoryMachines", true))
                node.Children.Add(new TreeNode { Obj = machine });
            return node;
        }

        static IEnumerable<SpfObject> Machines(TreeNode node) =>
            node.Children.SelectMany(n => n.Obj.ClassDef == "RENVATECMachine" ? new[] { n.Obj } : Machines(n));

        /// <summary>
        /// The trees of the factories (or sub-factories) the FactoryUID elements name, all
        /// factories without one; an unknown UID adds nothing. ResultFormat Flat: the machines of
        /// the trees only, without a structure.
        /// </summary>
        static void AllMachinesInFactoryTrees(Ctx c)
        {
            var uids = c.Texts("FactoryUID").ToList();
            var roots = (uids.Count == 0 ? c.S.Live.Where(o => o.ClassDef == "SPFPlant") : uids.Select(c.S.ByUID).Where(o => o != null))
                .Select(f => FactoryTree(c.S, f)).ToList();
            if (c.Text("ResultFormat") == "Flat") c.Container(roots.SelectMany(Machines).Distinct());
            else TreeContainer(c, roots);
        }
    
        /// <summary>
        /// Moves the machine to the factory or sub-factory NewFactoryUID (its old factory
        /// relationship goes) and renames it to NewMachineName when one is given.
        /// </summary>
        static void MoveMachine(Ctx c)
        {
            var machine = c.S.ByUID(c.Text("MachineUID"));
            var target = c.S.ByUID(c.Text("NewFactoryUID"));
            if (machine?.ClassDef != "RENVATECMachine" || (target?.ClassDef != "SPFPlant" && target?.ClassDef != "RENVATECSubFactory"))
            {
                c.Exception(6953, "No machine '" + c.Text("MachineUID") + "' or factory '" + c.Text("NewFactoryUID") + "'.");
                return;
            }
            // The client applies the change: the old links as DeletedItems, the new one as NewItems.
            var ch = new WfChanges();
            foreach (var rel in c.S.RelsOf(machine, "RENVATECFactoryMachines", false).Concat(c.S.RelsOf(machine, "RENVATECSubFactoryMachines", false)).ToList())
            {
                c.S.Remove(rel);
                ch.Deleted.Add(rel);
            }
            ch.New.Add(c.S.NewRel(target.ClassDef == "SPFPlant" ? "RENVATECFactoryMachines" : "RENVATECSubFactoryMachines", target, machine));
            if (!string.IsNullOrEmpty(c.Text("NewMachineName"))) machine.Set("IObject", "Name", c.Text("NewMachineName"));
            ch.Touch(machine);
            ch.Reply(c);
        }

        /// <summary>The files once composed into the program (their SPFFileComposition terminated) and not composed now.</summary>
        static List<SpfObject> TerminatedFiles(Store s, SpfObject program)
        {
            if (program == null) return new List<SpfObject>();
            var current = Related(s, program, "SPFFileComposition", false);
            return s.All.Where(r => r.IsRel && r.Terminated && r.Get("IRel", "DefUID") == "SPFFileComposition" && r.Get("IRel", "UID2") == program.UID)
                .Select(r => s.ByUID(r.Get("IRel", "UID1"))).Where(f => f != null && !current.Contains(f)).Distinct().ToList();
        }

        /// <summary>Composes the terminated files FileUID names into the program ProgramUID again.</summary>
        static void RestoreFiles(Ctx c)
        {
            var program = c.S.ByUID(c.Text("ProgramUID"));
            if (program == null) { c.Exception(6953, "No program with UID '" + c.Text("ProgramUID") + "'."); return; }
            var terminated = TerminatedFiles(c.S, program);
            var restored = new List<SpfObject>();
            foreach (string uid in c.Texts("FileUID"))
            {
                var file = terminated.FirstOrDefault(f => f.UID == uid);
                if (file == null) c.Exception(6953, "Program '" + program.Name + "' has no terminated file '" + uid + "'.");
                else restored.Add(c.S.NewRel("SPFFileComposition", file, program));
            }
            c.Container(restored);
        }

        /// <summary>
        /// Pushes programs to the machines they are related to: the programs of the factory
        /// FactoryUID, or the program the request names. Each push is recorded as a
        /// RENVATECProgramDownload object (program, machine, files) and listed in the reply.
        /// </summary>
        static void RunProgramDownloadTask(Ctx c)
        {
            var factory = c.S.ByUID(c.Text("FactoryUID"));
            var programs = factory != null ? Related(c.S, factory, "RENVATECFactoryPrograms", true) : c.NamedObjects(true);
            if (programs.Count == 0) { c.Exception(6953, "No program to push."); return; }
            var pushes = c.Add("Pushes");
            foreach (var program in programs)
                foreach (var machine in Related(c.S, program, "RENVATECMachinePrograms", false))
                {
                    var files = Related(c.S, program, "SPFFileComposition", false);
                    var push = c.Add("Push", null, pushes);
                    push.SetAttribute("Program", program.UID);
                    push.SetAttribute("Machine", machine.UID);
                    push.SetAttribute("Files", string.Join(";", files.Select(f => f.Prop("SPFLocalFileName") ?? f.Name)));
                    var record = c.S.NewObject("RENVATECProgramDownload", null, "IMMSProgramDownload");
                    record.Set("IObject", "Name", program.Name + " to " + machine.Name);
                    record.Set("IMMSProgramDownload", "RENVATECProgramDownloadFiles", push.GetAttribute("Files"));
                    c.S.NewRel("RENVATECProgramDownloadProgram", record, program);
                    c.S.NewRel("RENVATECProgramDownloadMachine", record, machine);
                }
        }

        static bool IsRENVATECRole(SpfObject role) => role.Ifaces.ContainsKey("IMMSRole");

        /// <summary>
        /// Replaces the user's RENVATEC roles by those RoleUID names, assigned in every factory;
        /// the user's other role assignments stay.
        /// </summary>
        static void SetUserRoles(Ctx c)
        {
            var user = c.S.ByUID(c.Text("UserUID"));
            var roles = c.Texts("RoleUID").Select(c.S.ByUID).ToList();
            if (user == null || roles.Any(r => r == null || !IsRENVATECRole(r)))
            {
                c.Exception(6953, "No user '" + c.Text("UserUID") + "' or no RENVATEC role among " + string.Join(", ", c.Texts("RoleUID")) + ".");
                return;
            }
            foreach (var a in Related(c.S, user, "SPFRoleAssignmentUser", false).ToList())
                if (Related(c.S, a, "SPFRoleAssignmentRole", true).Any(IsRENVATECRole)) Remove(c.S, a, false);
            foreach (var role in roles)
                foreach (var factory in c.S.Live.Where(o => o.ClassDef == "SPFPlant").ToList())
                {
                    var a = c.S.NewObject("SPFRoleAssignment", null, "ISPFRoleAssignment");
                    a.Set("IObject", "Name", role.Name + " of " + user.Name + " in " + factory.Name);
                    c.S.NewRel("SPFRoleAssignmentUser", a, user);
                    c.S.NewRel("SPFRoleAssignmentRole", a, role);
                    c.S.NewRel("SPFRoleAssignmentConfigItem", a, factory);
                }
            c.Container(RolesOf(c.S, user).Distinct());
        }

        /// <summary>The users holding the role the request names, in the factory FactoryUID when one is given.</summary>
        static void UsersForRoleInConfig(Ctx c)
        {
            var role = c.NamedObjects(true).FirstOrDefault();
            var factory = c.S.ByUID(c.Text("FactoryUID"));
            var users = role == null ? new List<SpfObject>() : c.S.Live.Where(o => o.ClassDef == "SPFLoginUser" &&
                RolesOf(c.S, o, c.Text("FactoryUID") == null ? null : new[] { factory }).Contains(role)).ToList();
            c.Container(users);
        }
    }
}
