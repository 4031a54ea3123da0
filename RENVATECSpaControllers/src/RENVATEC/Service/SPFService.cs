/*
 * Reads products, part trees, revisions and colour maps from an SPF server for one web session,
 * through a single ServerConnect that InitializeProductsCache must create before any other call.
 * Each public query sends one request on that connection and then parses the reply with
 * ReplyStructure, so a reply must be read before the next request replaces it. The product list
 * and the current revisions are kept in fields until a different session is initialized.
 * GetCurrentRevisions is built on GetProductsList and GetRevisions, then adds dimensions from one
 * batch request, and the Q-DAS methods work on its result.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Xml;
using RENVATEC.Data;
using RENVATEC.Data.Models;
using RENVATEC.Data.SPFHelper;
using RENVATEC.Service.Interfaces;
using RENVATEC.Unity.Attributes;
using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;

namespace RENVATEC.Service
{
    /// <summary>
    /// ISPFService over the server requests of ServerConnect. The products and their current
    /// revisions are read once for each SPF session (InitializeProductsCache) and kept.
    /// </summary>
    [IoC(Lifetime = IocLifetime.Session)]
    public class SPFService : ISPFService
    {
        /// <summary>
        /// Only children of these three classes become parts in ToPartTree; other related objects
        /// in the reply are left out of the tree.
        /// </summary>
        private static readonly string[] DocumentClasses = { "SPFDesignDocMaster", "SPFDesignDocRevision", "SPFDesignDocVersion" };

        private ServerConnect serverConnect;
        /// <summary>
        /// Null means not read yet; InitializeProductsCache sets this and currentRevisions back to
        /// null when the session changes.
        /// </summary>
        private IList<RENVATECPart> products;
        private IList<MMSCADRevision> currentRevisions;
        /// <summary>
        /// Only SetCurrentFactory changes this field; InitializeProductsCache leaves it as it is,
        /// even for a new session.
        /// </summary>
        private RENVATECFactory currentFactory;

        /// <summary>
        /// Connects to the session's server; a new session drops what was read over the old one.
        /// </summary>
        public void InitializeProductsCache(SPFSession session)
        {
            // For the same session the connection and both caches stay, so repeated initialization
            // costs no server call.
            if (serverConnect != null && serverConnect.SPFSession == session)
            {
                return;
            }
            serverConnect = new ServerConnect(session);
            products = null;
            currentRevisions = null;
        }

        /// <summary>
        /// Every server call goes through here, so any query made before InitializeProductsCache
        /// throws.
        /// </summary>
        private ServerConnect Connect
        {
            get
            {
                if (serverConnect == null)
                {
                    throw new InvalidOperationException("The products of the SPF session are not initialized.");
                }
                return serverConnect;
            }
        }

        /// <summary>
        /// The objects of the Container of the last request's reply (none when it has no Container).
        /// </summary>
        private StructuredObjectCollection ReplyStructure()
        {
            // Parses the reply of the most recent request on the shared connection, using only the
            // first Container element in it.
            XmlNode container = Connect.ServerResponse == null ? null : Connect.ServerResponse.GetElementsByTagName("Container").Item(0);
            return container == null ? new StructuredObjectCollection() : Connect.SPFSession.InstantiateContainer(container).GetStructure();
        }

        private static bool IsRevision(IObject obj)
        {
            return obj.Interfaces.Contains("ISPFDocumentRevision");
        }

        private static string Text(IObject obj, string interfaceName, string propertyName)
        {
            return obj.Interfaces.Contains(interfaceName) && obj.Interfaces[interfaceName].Properties.Contains(propertyName)
                ? obj.Interfaces[interfaceName].Properties[propertyName].ToDisplayString()
                : null;
        }

        /// <summary>
        /// The products (document masters) of the factories the user may see.
        /// </summary>
        public IList<RENVATECPart> GetProductsList()
        {
            // Once read, the same list instance is returned to every caller for the rest of the
            // session.
            if (products == null)
            {
                Connect.GetDefaultProducts();
                // Only top-level objects of the reply are checked; masters nested below other
                // objects are not found.
                products = ReplyStructure().Cast<StructuredObject>()
                    .Where(s => s.IObject.ClassDefinitionUID == "SPFDesignDocMaster")
                    .Select(s => new RENVATECPart(s.IObject)).ToList();
            }
            return products;
        }

        /// <summary>
        /// The product with the parts of its assembly below it, level by level.
        /// </summary>
        public RENVATECPart GetProductPartTree(string productUid)
        {
            Connect.GetProductAssembly(productUid);
            // The first top-level object is taken as the product; an empty reply gives null.
            StructuredObject root = ReplyStructure().Cast<StructuredObject>().FirstOrDefault();
            return root == null ? null : ToPartTree(root);
        }

        /// <summary>
        /// Recursive, so the depth of the tree follows the depth of the assembly in the reply.
        /// </summary>
        private static RENVATECPart ToPartTree(StructuredObject node)
        {
            var part = new RENVATECPart(node.IObject);
            part.Children = node.Children.Cast<StructuredObject>()
                .Where(c => DocumentClasses.Contains(c.IObject.ClassDefinitionUID))
                .Select(ToPartTree).ToList();
            // Set after filtering, so a node whose children are all non-document objects reports
            // no children.
            part.HasChildren = part.Children.Count > 0;
            return part;
        }

        /// <summary>
        /// The part's revisions, each with its inspection plans and product documents; the reply
        /// holds them at its top, or below the part's document master.
        /// </summary>
        public IList<MMSCADRevision> GetRevisions(string partUid)
        {
            Connect.GetPartInfoForProductView(partUid);
            List<StructuredObject> roots = ReplyStructure().Cast<StructuredObject>().ToList();
            // The first top-level object that is not a revision is taken as the master; any
            // further non-revisions are ignored.
            StructuredObject master = roots.FirstOrDefault(s => !IsRevision(s.IObject));
            RENVATECPart part = master == null ? new RENVATECPart { UID = partUid } : new RENVATECPart(master.IObject);
            // Top-level revisions come first, then those under the master: a reply of
            // [Master{RevA, RevB}, RevC] yields RevC, RevA, RevB.
            IEnumerable<StructuredObject> nodes = master == null ? roots : roots.Concat(master.Children.Cast<StructuredObject>());
            var revisions = new List<MMSCADRevision>();
            foreach (StructuredObject node in nodes.Where(s => IsRevision(s.IObject)))
            {
                IObject obj = node.IObject;
                // Text gives null when the interface or property is missing, so these fields may
                // be null.
                var revision = new MMSCADRevision
                {
                    UID = obj.UID,
                    Name = obj.Name,
                    Description = obj.Description,
                    RenvatecPart = part,
                    RevisionNumber = Text(obj, "ISPFDocumentRevision", "SPFExternalRevision"),
                    RevisionState = Text(obj, "ISPFDocumentRevision", "SPFRevState"),
                    CadFileUrl = Text(obj, "IMMSExternalProductRevision", "RENVATECCadFileURL"),
                    Dimensions = new List<RENVATECDimension>()
                };
                // Only direct children of the revision are searched for plans and documents.
                List<IObject> children = node.Children.Cast<StructuredObject>().Select(c => c.IObject).ToList();
                // A child carrying both interfaces appears both as an inspection plan and as a
                // product document.
                revision.InspectionPlans = children.Where(c => c.Interfaces.Contains("IMMSInspectionPlan")).Select(c => new RENVATECInspectionPlan
                {
                    UID = c.UID,
                    Name = c.Name,
                    Description = c.Description,
                    Version = Text(c, "IMMSInspectionPlan", "RENVATECInspectionPlanVersion"),
                    DataType = Text(c, "IMMSInspectionPlan", "RENVATECInspectionPlanDataType"),
                    RenvatecCadRevision = revision
                }).ToList();
                revision.ProductDocuments = children.Where(c => c.Interfaces.Contains("IMMSProdDocument")).Select(c => new RENVATECProdDocument(c)).ToList();
                revisions.Add(revision);
            }
            return revisions;
        }

        /// <summary>
        /// The current revision of each product, with the dimensions of its part information.
        /// </summary>
        public IList<MMSCADRevision> GetCurrentRevisions()
        {
            // A non-empty or empty list is cached alike; only a new session makes this method ask
            // the server again.
            if (currentRevisions != null)
            {
                return currentRevisions;
            }
            var revisions = new List<MMSCADRevision>();
            // Each product costs one GetRevisions request, so n products mean n requests plus the
            // dimension request.
            foreach (RENVATECPart product in GetProductsList())
            {
                // The first revision whose state is "Current", in any letter case, is taken;
                // products without one are left out.
                MMSCADRevision current = GetRevisions(product.UID).FirstOrDefault(r => string.Equals(r.RevisionState, "Current", StringComparison.OrdinalIgnoreCase));
                if (current != null)
                {
                    // Points the revision at the cached product object, so GetQdasPartsList
                    // returns the same instances as GetProductsList.
                    current.RenvatecPart = product;
                    revisions.Add(current);
                }
            }
            // The dimensions of all current revisions come from one request, which is skipped when
            // there are none.
            XmlNode parts = revisions.Count == 0 ? null : Connect.GetPartsInfoWithRevisionUIDs(revisions.Select(r => r.UID).ToList());
            if (parts != null)
            {
                foreach (MMSCADRevision revision in revisions)
                {
                    // Expects Part elements directly under the returned node, matched by their
                    // RevisionUID attribute; dimensions are appended to the list GetRevisions
                    // created.
                    foreach (XmlElement dimension in parts.SelectNodes("Part[@RevisionUID='" + revision.UID + "']/Dimension"))
                    {
                        revision.Dimensions.Add(new RENVATECDimension { UID = dimension.GetAttribute("UID"), Name = dimension.GetAttribute("Name"), Type = dimension.GetAttribute("Type") });
                    }
                }
            }
            currentRevisions = revisions;
            return currentRevisions;
        }

        public byte[] GetCadFile(string cadFileUrl)
        {
            using (var client = new WebClient())
            {
                // The whole file is read into memory before it is returned.
                return client.DownloadData(cadFileUrl);
            }
        }

        /// <summary>
        /// The products whose current revision is a part in Q-DAS (keyed by the revision's GUID).
        /// </summary>
        public IList<RENVATECPart> GetQdasPartsList(Dictionary<string, QDASPart> qdasParts)
        {
            // A null map gives null rather than an empty list.
            if (qdasParts == null)
            {
                return null;
            }
            // Braces are trimmed from the UID before lookup: "{A1-B2}" is looked up as "A1-B2".
            return GetCurrentRevisions().Where(r => qdasParts.ContainsKey(r.UID.Trim('{', '}'))).Select(r => r.RenvatecPart).ToList();
        }

        /// <summary>
        /// Gives each dimension of the revision the Q-DAS characteristic of its name, and lists the
        /// matched characteristics' ids in QdasCharacteristicIds.
        /// </summary>
        public void MatchQdasData(MMSCADRevision revision, Dictionary<string, QDASCharacteristic> characteristics)
        {
            var matched = new List<string>();
            // Null dimensions count as an empty list, which leaves QdasCharacteristicIds as an
            // empty string.
            foreach (RENVATECDimension dimension in revision.Dimensions ?? new List<RENVATECDimension>())
            {
                QDASCharacteristic characteristic;
                // Dimensions without a name are skipped; two dimensions with the same name get the
                // same characteristic and add its id twice.
                if (dimension.Name != null && characteristics.TryGetValue(dimension.Name, out characteristic))
                {
                    dimension.Characteristic = characteristic;
                    // With dimensions D1 and D2 where only D2 matches a characteristic with charId
                    // 7, the result is "7".
                    matched.Add(characteristic.charId.ToString(CultureInfo.InvariantCulture));
                }
            }
            revision.QdasCharacteristicIds = string.Join(",", matched);
        }

        /// <summary>
        /// The colour map of that name as SetColorMapCriteria stored it, or null when there is none.
        /// </summary>
        public ColorMapCriteria GetColorMapCriteria(string colorMapId)
        {
            IObject colorMap = Connect.GetColorMapCriteria(colorMapId);
            if (colorMap == null)
            {
                return null;
            }
            Func<string, string> text = name => Text(colorMap, "IMMSColorMap", name);
            // Missing or empty text gives 0; other text is parsed with the current culture, and
            // the int fields truncate, so 2.9 becomes 2.
            Func<string, double> number = name => string.IsNullOrEmpty(text(name)) ? 0 : double.Parse(text(name));
            var criteria = new ColorMapCriteria
            {
                colorMapId = colorMapId,
                colorMapType = text("RENVATECColorMapType"),
                numberCycles = (int)number("RENVATECColorMapNumberCycles"),
                cyclesPerSecond = (int)number("RENVATECColorCyclesPerSecond"),
                startDate = text("RENVATECColorMapStartDate"),
                endDate = text("RENVATECColorMapEndDate"),
                negativeLowerValue = number("RENVATECColorMapNegativeLowerValue"),
                positiveLowerValue = number("RENVATECColorMapPositiveLowerValue"),
                negativeStepCount = (int)number("RENVATECColorMapNegativeStepCount"),
                positiveStepCount = (int)number("RENVATECColorMapPositiveStepCount")
            };
            // The first object at end 1 of the revision–colour-map relationship is taken as the
            // revision; none gives a null revisionId.
            IObject revision = colorMap.GetEnd2Relationships().GetRels("RENVATECPartRevisionColorMap").GetEnd1s().Cast<IObject>().FirstOrDefault();
            criteria.revisionId = revision == null ? null : revision.UID;
            string camera = text("RENVATECColorMapWebCamState");
            // Without stored camera state, the position, target and orientation keep their default
            // values.
            if (!string.IsNullOrEmpty(camera))
            {
                var state = new XmlDocument();
                state.LoadXml(camera);
                // A missing attribute gives empty text, which double.Parse rejects with a
                // FormatException.
                Func<string, double> at = name => double.Parse(state.DocumentElement.GetAttribute(name));
                criteria.positionX = at("pX");
                criteria.positionY = at("pY");
                criteria.positionZ = at("pZ");
                criteria.targetX = at("tX");
                criteria.targetY = at("tY");
                criteria.targetZ = at("tZ");
                criteria.orientationW = at("oW");
                criteria.orientationX = at("oX");
                criteria.orientationY = at("oY");
                criteria.orientationZ = at("oZ");
            }
            return criteria;
        }

        /// <summary>
        /// Stores the colour map on its revision; "true" when stored.
        /// </summary>
        public string SetColorMapCriteria(ColorMapCriteria colorMapCriteria)
        {
            // The outcome is returned as the text "true" or "false" rather than as a bool.
            return Connect.SetColorMap(colorMapCriteria) ? "true" : "false";
        }

        public RENVATECFactory GetCurrentFactory()
        {
            return currentFactory;
        }

        public void SetCurrentFactory(RENVATECFactory factory)
        {
            currentFactory = factory;
        }
    }
}
