/*
 * Registers the Breeze Web API route so that each request URL names its controller and its action
 * directly.
 */
using System.Web;
using System.Web.Http;
using System.Web.Http.Controllers;
using Breeze.WebApi;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace RENVATEC.Spa.App_Start 
{
    /// <summary>
    /// BreezeWebApiConfig
    /// </summary>
    public static class BreezeWebApiConfig 
    {
        /// <summary>
        /// RegisterBreezePreStart
        /// </summary>
        public static void RegisterBreezePreStart() 
        {
            // The template has no id segment, so arguments come from the query string.
            GlobalConfiguration.Configuration.Routes.MapHttpRoute(
                name: "BreezeApi",
                routeTemplate: "api/{controller}/{action}"
            );
        }
    }
}
