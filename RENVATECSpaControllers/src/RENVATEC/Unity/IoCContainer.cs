using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Web.Http.Controllers;
using Microsoft.Practices.Unity;
using RENVATEC.Unity.Attributes;

namespace RENVATEC.Unity
{
    /// <summary>
    /// Builds the application's Unity container from the classes of the given assemblies: each
    /// public class that carries [IoC] or implements a RENVATEC interface is registered under its
    /// own type and under those interfaces, with the lifetime its attribute names (per session when
    /// it has none). Controllers are made for each request: Web API refuses a controller instance
    /// that has served a request before, whatever the attribute says.
    /// </summary>
    public static class IoCContainer
    {
        public static IUnityContainer Create(params Assembly[] assemblies)
        {
            var container = new UnityContainer();
            foreach (Type type in assemblies.SelectMany(a => a.GetTypes()).Where(t => t.IsClass && t.IsPublic && !t.IsAbstract))
            {
                var attribute = (IoCAttribute)Attribute.GetCustomAttribute(type, typeof(IoCAttribute));
                Type[] services = type.GetInterfaces().Where(i => i.Namespace != null && i.Namespace.StartsWith("RENVATEC.", StringComparison.Ordinal)).ToArray();
                if (attribute == null && services.Length == 0)
                {
                    continue;
                }
                container.RegisterType(type, type, CreateLifetimeManager(GetLifetime(type, attribute)));
                foreach (Type service in services)
                {
                    container.RegisterType(service, type);
                }
            }
            return container;
        }

        public static IocLifetime GetLifetime(Type type, IoCAttribute attribute)
        {
            if (typeof(IHttpController).IsAssignableFrom(type) || typeof(System.Web.Mvc.IController).IsAssignableFrom(type))
            {
                return IocLifetime.Request;
            }
            return (attribute ?? new IoCAttribute()).Lifetime;
        }

        private static LifetimeManager CreateLifetimeManager(IocLifetime lifetime)
        {
            switch (lifetime)
            {
                case IocLifetime.ContainerControlled:
                    return new ContainerControlledLifetimeManager();
                case IocLifetime.Request:
                    return new HttpContextLifetimeManager(false);
                case IocLifetime.Session:
                    return new HttpContextLifetimeManager(true);
                default:
                    return new TransientLifetimeManager();
            }
        }
    }

    /// <summary>
    /// Keeps an instance in the current request's items, or in its ASP.NET session. Outside a
    /// request nothing is kept, so each resolution makes a new instance; a request without a
    /// session keeps session instances for that request only.
    /// </summary>
    public class HttpContextLifetimeManager : LifetimeManager
    {
        private readonly string key = "RENVATEC.Unity." + Guid.NewGuid();
        private readonly bool perSession;

        public HttpContextLifetimeManager(bool perSession)
        {
            this.perSession = perSession;
        }

        public override object GetValue()
        {
            HttpContext context = HttpContext.Current;
            if (context == null)
            {
                return null;
            }
            return perSession && context.Session != null ? context.Session[key] : context.Items[key];
        }

        public override void SetValue(object newValue)
        {
            HttpContext context = HttpContext.Current;
            if (context == null)
            {
                return;
            }
            if (perSession && context.Session != null)
            {
                context.Session[key] = newValue;
            }
            else
            {
                context.Items[key] = newValue;
            }
        }

        public override void RemoveValue()
        {
            HttpContext context = HttpContext.Current;
            if (context == null)
            {
                return;
            }
            if (perSession && context.Session != null)
            {
                context.Session.Remove(key);
            }
            context.Items.Remove(key);
        }
    }

    /// <summary>
    /// Lets Web API and MVC take their controllers and services from the container. A type the
    /// container does not know is answered with nothing, so the framework uses its own default.
    /// </summary>
    public class UnityDependencyResolver : System.Web.Http.Dependencies.IDependencyResolver, System.Web.Mvc.IDependencyResolver
    {
        private readonly IUnityContainer container;

        public UnityDependencyResolver(IUnityContainer container)
        {
            this.container = container;
        }

        public object GetService(Type serviceType)
        {
            return container.IsRegistered(serviceType) ? container.Resolve(serviceType) : null;
        }

        public IEnumerable<object> GetServices(Type serviceType)
        {
            return container.IsRegistered(serviceType) ? container.ResolveAll(serviceType) : Enumerable.Empty<object>();
        }

        public System.Web.Http.Dependencies.IDependencyScope BeginScope()
        {
            return this;
        }

        public void Dispose()
        {
        }
    }
}
