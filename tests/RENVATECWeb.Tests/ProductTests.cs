/*
 * Exercises the product endpoints, each test in one logged-in Browser: the product list and tree,
 * a housing revision's inspection plans, documents and CAD file, the factory-scoped
 * GetProductsData, and a colour map written and then read back. GetProductsList is called before
 * the other product calls, because the list opens the session's products. GetProductsData without
 * a product id relies on SetCurrentFactory having chosen a factory first.
 */
using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace RENVATECWeb.Tests
{
    /// <summary>Products, parts and inspection plans, against the products in the SPF stand-in's data.</summary>
    [Collection("web")]
    public class ProductTests
    {
        private readonly WebApp app;

        public ProductTests(WebApp app)
        {
            this.app = app;
        }

        /// <summary>
        /// Projects each token's property, Name by default, to a string, and a token without that
        /// property gives null. The results keep the server's order, so callers sort them when only
        /// membership matters.
        /// </summary>
        private static string[] Names(System.Collections.Generic.IEnumerable<JToken> list, string property = "Name") => list.Select(p => (string)p[property]).ToArray();

        [Fact]
        public void ProductsTreesRevisionsCadFileAndProductsData()
        {
            var browser = new Browser(app);
            browser.Login();
            // The list (it opens the session's products) holds the masters; the assemblies have children.
            JToken products = browser.Get("GetProductsList");
            Assert.Equal(new[] { "Bolt M8", "Cover", "Housing assembly", "Shaft", "Washer" }, Names(products).OrderBy(n => n));
            // Keeps only the entries with HasChildren true and compares them by UID.
            Assert.Equal(new[] { "PRD_Housing", "PRD_Shaft" }, Names(products.Where(p => (bool)p["HasChildren"]), "UID").OrderBy(n => n));

            JToken tree = browser.Get("GetProductTree", ("UID", "PRD_Housing"));
            Assert.Equal(new[] { "Cover", "Shaft" }, Names(tree["Children"]));
            // Children[1] is Shaft, whose only child is Bolt M8, which shows that the tree keeps
            // nesting under Children.
            Assert.Equal(new[] { "Bolt M8" }, Names(tree["Children"][1]["Children"]));

            // Inspection plans newest version first; documents by version, newest first, then by name.
            JToken current = browser.Get("GetPartRevisions", ("partUID", "PRD_Housing")).Single(r => (string)r["RevisionState"] == "Current");
            Assert.Equal(new[] { "2", "1" }, Names(current["InspectionPlans"], "Version"));
            Assert.Equal(new[] { "DOC_Housing_Drawing_2", "DOC_Housing_Drawing_1", "DOC_Housing_Spec" }, Names(current["ProductDocuments"], "UID"));

            // The CAD URL is escaped because it travels as a query value. The body is an ASCII STL
            // solid, checked by its opening and closing lines.
            var cad = browser.Send("api/Breeze/GetCadFile?cadFileUrl=" + System.Uri.EscapeDataString((string)current["CadFileUrl"]));
            Assert.Equal("application/octet-stream", cad.Content.Headers.ContentType.MediaType);
            string stl = Browser.Text(cad);
            Assert.StartsWith("solid housing\n", stl);
            Assert.EndsWith("endsolid housing\n", stl);

            // Without a product id: the products of the current factory; with one: the parts below it.
            Assert.True((bool)browser.Get("SetCurrentFactory", ("factoryName", "Factory A")));
            // Washer is in the full list above but not here, because the result is limited to
            // Factory A.
            Assert.Equal(new[] { "Bolt M8", "Cover", "Housing assembly", "Shaft" }, Names(browser.Get("GetProductsData")).OrderBy(n => n));
            JToken parts = browser.Get("GetProductsData", ("productId", "PRD_Housing"));
            // Each part becomes Name:HasChildren, so Shaft with children gives Shaft:True, and one
            // comparison checks both values.
            Assert.Equal(new[] { "Cover:False", "Shaft:True" }, parts.Select(p => p["Name"] + ":" + p["HasChildren"]).OrderBy(n => n));
        }

        [Fact]
        public void AColourMapIsSetOnARevisionAndReadBack()
        {
            var browser = new Browser(app);
            browser.Login();
            browser.Get("GetProductsList");
            // Named parameters for the request, given as strings, ints or doubles. Element 1 is
            // revisionId, which the refusal case below replaces.
            var criteria = new (string, object)[]
            {
                ("colorMapId", "CM_Test"), ("revisionId", "REV_Housing_B"), ("colorMapType", "Cpk"), ("numberCycles", 2), ("cyclesPerSecond", 5),
                ("startDate", "2025-03-01"), ("endDate", "2025-03-31"), ("positionX", 1.5), ("positionY", 2), ("positionZ", 3), ("orientationW", 1),
                ("negativeLowerValue", -1), ("positiveLowerValue", 1.33), ("negativeStepCount", 3), ("positiveStepCount", 4)
            };
            // The server answers true only when the revision exists.
            Assert.Equal("true", (string)browser.Get("SetColorMapCriteria", criteria));
            JToken map = browser.Get("GetColorMapCriteria", ("colorMapId", "CM_Test"));
            // Each value read back is cast to the boxed type of its expected element, because
            // Assert.Equal on object arrays compares elements with Equals and boxed numbers of
            // different types never match. positionZ was sent as 3 and is read as the double 3.0.
            // The start date comes back in the slash-and-colon form with milliseconds.
            Assert.Equal(new object[] { "REV_Housing_B", "Cpk", 2, 5, "2025/03/01-00:00:00:000", 1.5, 3.0, 1.33, 4 },
                new object[] { (string)map["revisionId"], (string)map["colorMapType"], (int)map["numberCycles"], (int)map["cyclesPerSecond"],
                    (string)map["startDate"], (double)map["positionX"], (double)map["positionZ"], (double)map["positiveLowerValue"], (int)map["positiveStepCount"] });

            // A revision that does not exist is refused; a colour map that does not exist reads as null.
            criteria[1] = ("revisionId", "REV_None");
            // Only revisionId differs from the accepted request, so the refusal is due to the
            // unknown revision alone.
            Assert.Equal("false", (string)browser.Get("SetColorMapCriteria", criteria));
            // An unknown id yields a JSON null rather than an empty object or an error status.
            Assert.Equal(JTokenType.Null, browser.Get("GetColorMapCriteria", ("colorMapId", "CM_None")).Type);
        }
    }
}
