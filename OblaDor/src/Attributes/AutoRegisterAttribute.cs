using System;

namespace OblaDor.Attributes
{
    /// <summary>
    /// Behavior indicator for IOC
    /// </summary>
    public enum SolletixMvvmIocBehavior
    {
        /// <summary>
        /// The auto-register
        /// </summary>
        AutoRegister,
        /// <summary>
        /// The auto-register-prodected
        /// </summary>
        AutoRegisterProtected,
        /// <summary>
        /// The ignored
        /// </summary>
        Ignored
    }

    /// <summary>
    /// Lifetime indicator for IOC
    /// </summary>
    public enum SolletixMvvmIocLifetime
    {
        /// <summary>
        /// The singleton
        /// </summary>
        Singleton,
        /// <summary>
        /// The transient
        /// </summary>
        Transient
    }

    /// <summary>
    /// Type indicator for IOC
    /// </summary>
    public enum SolletixMvvmIocType
    {
        /// <summary>
        /// The class
        /// </summary>
        Class,
        /// <summary>
        /// The interface
        /// </summary>
        Interface
    }
}
