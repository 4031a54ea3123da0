using System;

namespace RENVATEC.Unity.Attributes
{
    /// <summary>
    /// How long the container keeps an instance it made.
    /// </summary>
    public enum IocLifetime
    {
        /// <summary>One instance for the whole application.</summary>
        ContainerControlled,
        /// <summary>One instance for each HTTP request.</summary>
        Request,
        /// <summary>One instance for each ASP.NET session (each logged-in user).</summary>
        Session,
        /// <summary>A new instance at every resolution.</summary>
        Transient
    }

    /// <summary>
    /// Marks a class for registration in the container, under its own type and under each
    /// RENVATEC interface it implements. A class without it is registered per session.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
    public class IoCAttribute : Attribute
    {
        public IoCAttribute()
        {
            Lifetime = IocLifetime.Session;
        }

        public IocLifetime Lifetime { get; set; }
    }
}
