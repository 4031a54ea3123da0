using System.Net;
using System.Net.Http;
using System.Web;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;
using RENVATECStrings.Properties;

namespace RENVATEC.Spa
{
    /// <summary>
    /// Lets an action run only in a session where a user has logged in and holds a licence;
    /// otherwise the request is answered with an error in the session's language.
    /// </summary>
    public class SessionActionFilterAttribute : ActionFilterAttribute
    {
        public override void OnActionExecuting(HttpActionContext actionContext)
        {
            System.Web.SessionState.HttpSessionState session = HttpContext.Current == null ? null : HttpContext.Current.Session;
            var sessionObject = session == null ? null : session[SessionObject.SessionKey] as SessionObject;
            if (sessionObject != null && sessionObject.SPFuser != null && sessionObject.Licensed)
            {
                return;
            }
            RENVATECApplication.Current.SetCurrentLanguage(session == null ? null : session["UICulture"] as string);
            if (session == null)
            {
                actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.InternalServerError, Resources.Client_SessionStateError);
            }
            else if (sessionObject == null || sessionObject.SPFuser == null)
            {
                actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.Unauthorized, Resources.Client_SessionTimeout);
            }
            else
            {
                actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.Forbidden, Resources.Client_SessionLicenseError);
            }
        }
    }
}
