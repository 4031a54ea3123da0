// Stand-in for the SPF server: the RENVATEC server methods for products, computed from the store.
// A product is a document master; RENVATECPlantProduct relates it to the plants it is private
// to (a product without one is public), RENVATECAssemblyPart to the parts of its assembly,
// SPFDocumentRevisions to its revisions. A revision relates to its inspection plans
// (RENVATECRevisionInspectionPlan), product documents (RENVATECRevisionProdDocument) and CAD file
// (RENVATECRevisionCadFile) and its dimensions (RENVATECRevisionDimension). Tree replies carry a
// Structure element (obj elements by obid).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;

namespace SPFServerStandIn
{
    static partial class Methods
    {
        static readonly Dictionary<string, Action<Ctx>> ProductHandlers = new Dictionary<string, Action<Ctx>>(StringComparer.OrdinalIgnoreCase)
        {
            ["RENVATECGetProductsFiltered"] = GetProductsFiltered,
            ["RENVATECGetAssemblyLine"] = GetAssemblyLine,
            ["RENVATECGetPartInfoForProductView"] = GetPartInfoForProductView,
            ["RENVATECGetPartsInfoWithUIDs"] = GetPartsInfoWithUIDs,
        };

        /// <summary>A tree node for a reply's Structure element.</summary>
        class TreeNode
        {
            public SpfObject Obj;
            public List<TreeNode> Children = new List<TreeNode>();
        }

        /// <summary>The objects at the other end of an object's live relationships of a definition.</summary>
        static List<SpfObject> Related(Store s, SpfObject o, string defUID, bool plus) =>
            s.RelsOf(o, defUID, plus).OrderBy(r => int.TryParse(r.Get("IRel", "OrderValue"), out int n) ? n : 0)
                .Select(r => s.OtherEnd(r, plus)).Where(x => x != null).ToList();

        /// <summary>
        /// A Container with the tree's objects, the relationships among them and a Structure of
        /// the tree; each object once, as ToXml writes it after the dynamic values are added.
        /// </summary>
        static void TreeContainer(Ctx c, IEnumerable<TreeNode> roots, Action<SpfObject, XmlElement> dynamic = null, string name = "Container")
        {
            var objects = new List<SpfObject>();
            Action<TreeNode> collect = null;
            collect = n => { if (!objects.Contains(n.Obj)) objects.Add(n.Obj); n.Children.ForEach(collect); };
            foreach (var r in roots) collect(r);
            var container = c.Add(name);
            foreach (var o in objects)
            {
                var e = c.S.ToXml(c.Doc, o);
                dynamic?.Invoke(o, e);
                container.AppendChild(e);
            }
            foreach (var rel in c.S.Live.Where(r => r.IsRel && objects.Any(o => o.UID == r.Get("IRel", "UID1")) && objects.Any(o => o.UID == r.Get("IRel", "UID2"))))
                container.AppendChild(c.S.ToXml(c.Doc, rel));
            var structure = c.Add("Structure", null, container);
            structure.SetAttribute("ColumnSetUID", "");
            Action<TreeNode, XmlElement> write = null;
            write = (n, parent) =>
            {
                var e = c.Add("obj", null, parent);
                e.SetAttribute("obid", n.Obj.OBID);
                foreach (var child in n.Children) write(child, e);
            };
            foreach (var r in roots) write(r, structure);
        }

        static SpfObject Product(Ctx c, string uid)
        {
            var product = c.S.ByUID(uid);
            if (product == null || !product.Ifaces.ContainsKey("ISPFDocumentMaster"))
            {
                c.Exception(6953, "No product with UID '" + uid + "'.");
                return null;
            }
            return product;
        }

        /// <summary>Whether the product's assembly has parts; the server's DynProductHasChild.</summary>
        static void ProductDynamics(Ctx c, SpfObject o, XmlElement e)
        {
            if (!o.Ifaces.ContainsKey("ISPFDocumentMaster")) return;
            var assembly = (XmlElement)e.SelectSingleNode("IMMSAssembly") ?? (XmlElement)e.AppendChild(c.Doc.CreateElement("IMMSAssembly"));
            assembly.SetAttribute("DynProductHasChild", (Related(c.S, o, "RENVATECAssemblyPart", true).Count > 0).ToString());
        }

        /// <summary>
        /// The products in the data scope: OnlyPrivateScope those of the PlantUID plants,
        /// PublicScope those of no plant, BothPublicPrivateScope both; narrowed by ProductID,
        /// ProductName (a pattern) and CreatedFromDate. Each comes with its revisions.
        /// </summary>
        static void GetProductsFiltered(Ctx c)
        {
            string scope = c.Text("RENVATECDataScopeType") ?? "BothPublicPrivateScope";
            bool withPrivate = scope == "OnlyPrivateScope" || scope == "BothPublicPrivateScope";
            bool withPublic = scope == "PublicScope" || scope == "BothPublicPrivateScope";
            if (!withPrivate && !withPublic) throw new SpfFault(6100, "Unknown RENVATECDataScopeType '" + scope + "'.");
            var plants = new HashSet<string>(c.Texts("PlantUID"));
            var products = c.S.Live.Where(o => o.Ifaces.ContainsKey("ISPFDocumentMaster")).Where(o =>
            {
                var owners = Related(c.S, o, "RENVATECPlantProduct", false);
                return owners.Count == 0 ? withPublic : withPrivate && owners.Any(p => plants.Contains(p.UID));
            });
            if (c.Text("ProductID") != null) products = products.Where(o => o.UID == c.Text("ProductID"));
            if (c.Text("ProductName") != null) products = products.Where(o => Store.Matches(o.Name, c.Text("ProductName"), c.CaseSensitive));
            if (c.Text("CreatedFromDate") != null) products = products.Where(o => string.CompareOrdinal(o.Get("IObject", "CreationDate"), c.Text("CreatedFromDate")) >= 0);
            TreeContainer(c, products.OrderBy(o => o.Name).Select(o => new TreeNode
            {
                Obj = o,
                Children = Related(c.S, o, "SPFDocumentRevisions", true).Select(r => new TreeNode { Obj = r }).ToList()
            }), (o, e) => ProductDynamics(c, o, e));
        }

        /// <summary>
        /// The product with the parts of its assembly below it, ProductLevel levels deep (every
        /// level without one).
        /// </summary>
        static void GetAssemblyLine(Ctx c)
        {
            var product = Product(c, c.Text("ProductID"));
            if (product == null) return;
            int levels = int.TryParse(c.Text("ProductLevel"), out int n) ? n : int.MaxValue;
            Func<SpfObject, int, List<SpfObject>, TreeNode> build = null;
            build = (o, level, path) => new TreeNode
            {
                Obj = o,
                Children = level >= levels ? new List<TreeNode>() : Related(c.S, o, "RENVATECAssemblyPart", true)
                    .Where(p => !path.Contains(p)).Select(p => build(p, level + 1, path.Concat(new[] { p }).ToList())).ToList()
            };
            TreeContainer(c, new[] { build(product, 0, new List<SpfObject> { product }) }, (o, e) => ProductDynamics(c, o, e));
        }

        /// <summary>
        /// The product, its revisions below it and below each revision its inspection plans and
        /// product documents. A revision's RENVATECCadFileURL is where its CAD file downloads from.
        /// </summary>
        static void GetPartInfoForProductView(Ctx c)
        {
            var product = Product(c, c.Text("ProductID"));
            if (product == null) return;
            var root = new TreeNode
            {
                Obj = product,
                Children = Related(c.S, product, "SPFDocumentRevisions", true).Select(r => new TreeNode
                {
                    Obj = r,
                    Children = Related(c.S, r, "RENVATECRevisionInspectionPlan", true).Concat(Related(c.S, r, "RENVATECRevisionProdDocument", true))
                        .Select(x => new TreeNode { Obj = x }).ToList()
                }).ToList()
            };
            TreeContainer(c, new[] { root }, (o, e) =>
            {
                ProductDynamics(c, o, e);
                var cad = o.Ifaces.ContainsKey("ISPFDocumentRevision") ? Related(c.S, o, "RENVATECRevisionCadFile", true).FirstOrDefault() : null;
                string url = cad == null ? null : CadFileUrl(c, cad);
                if (url == null) return;
                var revision = (XmlElement)e.SelectSingleNode("IMMSExternalProductRevision") ?? (XmlElement)e.AppendChild(c.Doc.CreateElement("IMMSExternalProductRevision"));
                revision.SetAttribute("RENVATECCadFileURL", url);
            });
        }

        /// <summary>
        /// Parts/Part (RevisionUID) per RevisionUID asked for, each with a Dimension (UID, Name,
        /// Type) per dimension of that revision; an unknown revision is an exception.
        /// </summary>
        static void GetPartsInfoWithUIDs(Ctx c)
        {
            var parts = c.Add("Parts");
            foreach (string uid in c.Texts("RevisionUID"))
            {
                var revision = c.S.ByUID(uid);
                if (revision == null || !revision.Ifaces.ContainsKey("ISPFDocumentRevision"))
                {
                    c.Exception(6953, "No revision with UID '" + uid + "'.");
                    continue;
                }
                var part = c.Add("Part", null, parts);
                part.SetAttribute("RevisionUID", uid);
                foreach (var d in Related(c.S, revision, "RENVATECRevisionDimension", true))
                {
                    var e = c.Add("Dimension", null, part);
                    e.SetAttribute("UID", d.UID);
                    e.SetAttribute("Name", d.Name);
                    e.SetAttribute("Type", d.Get("IMMSDimension", "RENVATECDimensionType") ?? "");
                }
            }
        }

        /// <summary>
        /// The address the CAD file's own bytes download from (Files/-/name serves an upload as
        /// it is): the stored file, kept in 011's compressed format, is expanded there once.
        /// </summary>
        static string CadFileUrl(Ctx c, SpfObject file)
        {
            string name = file.Get("ISPFFile", "SPFLocalFileName") ?? file.Name;
            if (!c.S.Uploads.ContainsKey(name))
            {
                if (!c.S.Files.TryGetValue(file.OBID, out var packed)) return null;
                using (var input = new MemoryStream(packed))
                using (var output = new MemoryStream())
                {
                    SPF.Utilities.FileUtilities.DeCompressFile(input, output);
                    c.S.Uploads[name] = output.ToArray();
                }
            }
            return c.BaseUrl + "Files/-/" + Uri.EscapeDataString(name);
        }
    }
}
