/*
 * Requests the site root through a Browser bound to the shared WebApp fixture. It checks that the
 * answer is 200 OK and that the HTML carries the page title and the applicationHost container.
 */
using System.Net;
using Xunit;

namespace RENVATECWeb.Tests
{
    /// <summary>The HotTowel page, the site's default route.</summary>
    [Collection("web")]
    public class IndexTests
    {
        private readonly WebApp app;

        public IndexTests(WebApp app)
        {
            this.app = app;
        }

        [Fact]
        public void TheSiteServesTheHotTowelPage()
        {
            var response = new Browser(app).Send("");
            Assert.Equal(HttpStatusCode.OK, response.StatusCode);
            string page = Browser.Text(response);
            Assert.Contains("<title>RENVATEC</title>", page);
            Assert.Contains("<div id=\"applicationHost\">", page);
        }
    }
}
