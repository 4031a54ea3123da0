using System.Linq;
using System.Net;
using Newtonsoft.Json.Linq;
using RENVATECStrings.Properties;
using Xunit;

namespace RENVATECWeb.Tests
{
    /// <summary>What the client reads when it starts, before a user logs in, and the settings a user reads and writes once logged in.</summary>
    [Collection("web")]
    public class BootTests
    {
        private readonly WebApp app;

        public BootTests(WebApp app)
        {
            this.app = app;
        }

        [Fact]
        public void TheClientBootsWithStringsHelpTabsVersionCurrencyAndSettings()
        {
            var browser = new Browser(app);
            // No German strings exist, so every key comes in English.
            JToken strings = browser.Get("GetResoureceStrings", ("languageName", "de"));
            Assert.Equal(Resources.Controller_Logout, (string)strings["Controller_Logout"]);
            Assert.Contains(browser.Get("GetHelpNameLinks"), l => (string)l["Name"] == "Login" && (string)l["Link"] == "Login.htm");
            // A custom tab without a title is left out.
            Assert.Equal(new[] { "Help" }, browser.Get("GetCustomPages").Select(p => (string)p["Name"]));
            string[] initial = ((string)browser.Get("GetRENVATECInitialData")).Split(',');
            Assert.Equal(new[] { "1.0.0.0", "False" }, new[] { initial[0], initial[5] });
            Assert.Equal("€", (string)browser.Get("GetCurrencySymbol", ("productionCurrency", "EUR")));
            browser.Login();
            Assert.Equal("SPFServer", (string)browser.Get("GetConfig", ("key", "SiteName")));
        }

        [Fact]
        public void ASettingWrittenIsReadBack()
        {
            var browser = new Browser(app);
            // Without a session the settings are neither read nor written.
            Assert.Equal(HttpStatusCode.Unauthorized, browser.Send("api/Breeze/WriteConfig?key=TestSetting&val=1").StatusCode);
            Assert.Equal(HttpStatusCode.Unauthorized, browser.Send("api/Breeze/GetConfig?key=SiteName").StatusCode);
            browser.Login();
            Assert.True((bool)browser.Get("WriteConfig", ("key", "TestSetting"), ("val", "2")));
            Assert.Equal("2", (string)browser.Get("GetConfig", ("key", "TestSetting")));
            Assert.Equal(JTokenType.Null, browser.Get("GetConfig", ("key", "NoSuchKey")).Type);
        }

        [Fact]
        public void TheOptionsAreMadeOnceOnTheServerAndReadByEverySession()
        {
            var first = new Browser(app);
            first.Login();
            JToken options = first.Get("GetRENVATECOptions");
            Assert.Equal(0, (int)options["RENVATECOptionsDaysBetweenPasswordChange"]);
            var second = new Browser(app);
            second.Login("operator", "operator");
            Assert.Equal((string)options["UID"], (string)second.Get("GetRENVATECOptions")["UID"]);
        }
    }
}
