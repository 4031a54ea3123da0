/*
 * Drives the account endpoints through Browser objects that share one WebApp fixture: a captcha
 * fetch, logins for two accounts with their permission sets, logout, a refused password, and a
 * locked account whose password is reset with a verification code read from the SPFServer process
 * log. The xUnit "web" collection shares that fixture and runs its classes one after another. For
 * that reason the lock test ends by setting the operator password back, so any later login as
 * operator with password operator still works.
 */
using System;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;
using RENVATECStrings.Properties;
using Xunit;

namespace RENVATECWeb.Tests
{
    /// <summary>Login, session heartbeat, captcha, logout, lock and password reset.</summary>
    [Collection("web")]
    public class LoginTests
    {
        private readonly WebApp app;

        public LoginTests(WebApp app)
        {
            this.app = app;
        }

        [Fact]
        public void AUserLogsInKeepsTheSessionAndLogsOut()
        {
            var browser = new Browser(app);
            // The captcha arrives as a two-element array: a PNG data URI, then a five-character
            // string.
            string[] captcha = browser.Get("GetValidateCode").ToObject<string[]>();
            Assert.StartsWith("data:image/png;base64,iVBOR", captcha[0]);
            Assert.Equal(5, captcha[1].Length);
            // The no-argument Login returns the account object, and the assertion shows that it
            // signs in as admin.
            JToken admin = browser.Login();
            Assert.Equal("admin", (string)admin["SPFLoginName"]);
            Assert.True((bool)browser.Get("GetSessionState"));
            // The roles' client methods give the permissions: the administrator all 32, a viewer only the views.
            Assert.Equal(32, admin["Permissions"].Count());
            Assert.True((bool)admin["CanFactoryCreate"]);
            // The viewer logs in through its own Browser, apart from the admin browser that logs
            // out below.
            JToken viewer = new Browser(app).Login("operator", "operator");
            Assert.Equal(9, viewer["Permissions"].Count());
            Assert.Equal(new[] { false, true }, new[] { (bool)viewer["CanFactoryCreate"], (bool)viewer["CanFactoryView"] });
            Assert.Equal(new[] { "True", Resources.Controller_Logout }, browser.Get("Logout").ToObject<string[]>());
            // After logout the session endpoint answers 401 Unauthorized rather than false.
            Assert.Equal(HttpStatusCode.Unauthorized, browser.Send("api/Breeze/GetSessionState").StatusCode);
        }

        [Fact]
        public void AWrongPasswordIsRefused()
        {
            var browser = new Browser(app);
            JToken user = browser.Login("admin", "wrong");
            // A refused login still returns an account object, with an empty SPFLoginName and the
            // invalid-credentials text in Note, and it opens no session.
            Assert.Equal("", (string)user["SPFLoginName"]);
            Assert.Equal(Resources.Client_InvalidUserOrPsd, (string)user["Note"]);
            Assert.Equal(HttpStatusCode.Unauthorized, browser.Send("api/Breeze/GetSessionState").StatusCode);
        }

        [Fact]
        public void ALockedUserIsRefusedUntilThePasswordIsResetByVerification()
        {
            var browser = new Browser(app);
            Assert.True((bool)browser.Get("LockUser", ("userName", "operator"))["IsSuccess"]);
            Assert.Equal("", (string)browser.Login("operator", "operator")["SPFLoginName"]);

            Assert.True((bool)browser.Get("SendVerification", ("userName", "operator"))["IsSuccess"]);
            // Each send appends another line to the SPFServer log, so Last takes the newest code.
            string code = Regex.Matches(app.StandInLog("SPFServer"), @"Verification code for operator: (\d+)").Cast<Match>().Last().Groups[1].Value;
            Assert.True((bool)browser.Get("ResetPasswordByVerification", ("verificationCode", code), ("newPassword", "changed"))["IsSuccess"]);
            // A code serves once.
            Assert.False((bool)browser.Get("ResetPasswordByVerification", ("verificationCode", code), ("newPassword", "operator"))["IsSuccess"]);
            Assert.Equal("operator", (string)browser.Login("operator", "changed")["SPFLoginName"]);

            // Sets the operator password back to operator with a fresh code, so later logins as
            // operator are unaffected.
            browser.Get("SendVerification", ("userName", "operator"));
            code = Regex.Matches(app.StandInLog("SPFServer"), @"Verification code for operator: (\d+)").Cast<Match>().Last().Groups[1].Value;
            browser.Get("ResetPasswordByVerification", ("verificationCode", code), ("newPassword", "operator"));
        }
    }
}
