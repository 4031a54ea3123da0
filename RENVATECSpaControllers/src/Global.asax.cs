using System.Linq;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Dispatcher;
using System.Web.Http.WebHost;
using System.Web.Mvc;
using System.Web.Routing;
using System.Web.SessionState;
using QDAS;
using RENVATEC.Spa.App_Start;
using RENVATEC.Spa.Controllers;
using RENVATEC.Unity;
using Service.Pulse;

namespace RENVATEC.Spa
{
    /// <summary>
    /// The web application: the Web API route of the Breeze controller (with session state), the
    /// MVC route to the HotTowel page, and the container that makes the controllers and services.
    /// </summary>
    public class WebApiApplication : HttpApplication
    {
        protected void Application_Start()
        {
            BreezeWebApiConfig.RegisterBreezePreStart();
            // Controllers are looked for in this assembly only: under Mono, testing every type of
            // the other assemblies fails on those with fields of WPF types, which Mono lacks.
            GlobalConfiguration.Configuration.Services.Replace(typeof(IHttpControllerTypeResolver), new DefaultHttpControllerTypeResolver(
                t => t.Assembly == typeof(BreezeController).Assembly && t.IsClass && t.IsPublic && !t.IsAbstract && typeof(IHttpController).IsAssignableFrom(t)));
            foreach (Route route in RouteTable.Routes.OfType<Route>().Where(r => r.Url.StartsWith("api/")))
            {
                route.RouteHandler = new SessionRouteHandler();
            }
            RouteTable.Routes.MapRoute("Default", "{controller}/{action}/{id}",
                new { controller = "HotTowel", action = "Index", id = UrlParameter.Optional });

            var resolver = new UnityDependencyResolver(IoCContainer.Create(typeof(BreezeController).Assembly, typeof(QDASService).Assembly, typeof(PulseService).Assembly));
            GlobalConfiguration.Configuration.DependencyResolver = resolver;
            DependencyResolver.SetResolver(resolver);
            GlobalConfiguration.Configuration.EnsureInitialized();
        }

        protected void Session_Start()
        {
            Session[SessionObject.SessionKey] = new SessionObject();
        }
    }

    /// <summary>
    /// Serves the api routes with session state, which the Breeze controller keeps its user and
    /// services in.
    /// </summary>
    public class SessionRouteHandler : IRouteHandler
    {
        public IHttpHandler GetHttpHandler(RequestContext requestContext)
        {
            return new SessionControllerHandler(requestContext.RouteData);
        }
    }

    public class SessionControllerHandler : HttpControllerHandler, IRequiresSessionState
    {
        public SessionControllerHandler(RouteData routeData) : base(routeData)
        {
        }

        /// <summary>
        /// An action that sends its reply itself ends it with Response.End, which under Mono stops
        /// the request only on the thread that began it; after an asynchronous step the action
        /// returns, and Web API's own empty reply then fails on the headers already sent. That
        /// failure is dropped, since the action's reply has gone out.
        /// </summary>
        public override async Task ProcessRequestAsync(HttpContext context)
        {
            try
            {
                await base.ProcessRequestAsync(context);
            }
            catch (HttpException) when (HeadersSent(context.Response))
            {
            }
        }

        private static bool HeadersSent(HttpResponse response)
        {
            try
            {
                response.StatusCode = response.StatusCode;
                return false;
            }
            catch (HttpException)
            {
                return true;
            }
        }
    }
}
