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
            // Sets the default query and create configuration with the roles: this stand-in keeps no defaults.
            ["LoadConfigRoleSelectionData"] = c => { },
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
    }
}
