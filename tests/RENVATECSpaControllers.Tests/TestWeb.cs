/*
 * Makes ASP.NET requests for the tests and sets them as HttpContext.Current, with or without an
 * in-process session. Because tests set that shared current context, parallel test runs are turned
 * off for the whole assembly.
 */
using System;
using System.IO;
using System.Web;
using System.Web.SessionState;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RENVATECSpaControllers.Tests
{
    /// <summary>
    /// An ASP.NET request of the tests, with or without a session of its own.
    /// </summary>
    internal static class TestWeb
    {
        public static HttpContext Request(HttpSessionStateContainer session)
        {
            // Each call creates a new context for the same URL, so passing one session twice gives
            // two requests of the same session.
            var context = new HttpContext(new HttpRequest("", "http://127.0.0.1/api/Breeze/Test", ""), new HttpResponse(TextWriter.Null));
            if (session != null)
            {
                SessionStateUtility.AddHttpSessionStateToContext(context, session);
            }
            HttpContext.Current = context;
            return context;
        }

        public static HttpSessionStateContainer NewSession(SessionStateItemCollection items = null)
        {
            // The new GUID gives each session its own id; the other arguments are a 20-minute
            // timeout, a new session, cookies, in-process state, and not read-only.
            return new HttpSessionStateContainer(Guid.NewGuid().ToString("N"), items ?? new SessionStateItemCollection(), new HttpStaticObjectsCollection(),
                20, true, HttpCookieMode.UseCookies, SessionStateMode.InProc, false);
        }
    }
}
