/*
 * Tests SessionActionFilterAttribute by running OnActionExecuting on an action context holding a
 * bare request while TestWeb provides the current ASP.NET request. The filter leaves Response null
 * for a logged-in licensed user, and otherwise sets a refusal whose status depends on what is
 * missing: session state, a logged-in user, or a licence.
 */
using System.Net;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Http.Controllers;
using RENVATEC.Data;
using RENVATEC.Spa;
using Xunit;

namespace RENVATECSpaControllers.Tests
{
    public class SessionActionFilterTests
    {
        /// <summary>
        /// Puts the SessionObject under its key in the session items when one is given, makes a
        /// request with or without that session current, runs the filter and returns the context so
        /// its Response can be checked.
        /// </summary>
        private static HttpActionContext Run(bool withSession, SessionObject sessionObject)
        {
            var items = new System.Web.SessionState.SessionStateItemCollection();
            if (sessionObject != null)
            {
                items[SessionObject.SessionKey] = sessionObject;
            }
            TestWeb.Request(withSession ? TestWeb.NewSession(items) : null);
            var request = new HttpRequestMessage();
            request.SetConfiguration(new HttpConfiguration());
            var context = new HttpActionContext { ControllerContext = new HttpControllerContext { Request = request } };
            new SessionActionFilterAttribute().OnActionExecuting(context);
            // Cleared right after the filter, so the next test starts without a request.
            HttpContext.Current = null;
            return context;
        }

        [Fact]
        public void ALoggedInLicensedUserPasses()
        {
            Assert.Null(Run(true, new SessionObject { Licensed = true, SPFuser = new RENVATECUser() }).Response);
        }

        [Theory]
        [InlineData(false, false, false, HttpStatusCode.InternalServerError)] // no session state at all
        [InlineData(true, false, false, HttpStatusCode.Unauthorized)]         // a session where nobody logged in
        [InlineData(true, true, false, HttpStatusCode.Forbidden)]             // a user without a licence
        public void OtherRequestsAreRefused(bool withSession, bool withUser, bool licensed, HttpStatusCode status)
        {
            // The session object is built only when there is a session; its user is present or
            // null as the case requires.
            var sessionObject = withSession ? new SessionObject { Licensed = licensed, SPFuser = withUser ? new RENVATECUser() : null } : null;
            HttpResponseMessage response = Run(withSession, sessionObject).Response;
            Assert.Equal(status, response.StatusCode);
        }
    }
}
