using System;

namespace OblaDor.Interfaces
{
    /// <summary>
    /// Interface for Mediator
    /// </summary>
    public interface IMediator
    {
        /// <summary>
        /// Registers the specified i_ message.
        /// </summary>
        /// <param name="i_Message">The i_ message.</param>
        /// <param name="i_Callback">The i_ callback.</param>
        void Register(object i_Message, Action<object> i_Callback);

        /// <summary>
        /// Gets the key callback count.
        /// </summary>
        /// <param name="i_Key">The i_ key.</param>
        /// <returns>the coutn of the callbacks for  the key</returns>
        int GetKeyCallbackCount(object i_Key);

        /// <summary>
        /// Notifies the colleagues.
        /// </summary>
        /// <param name="i_Message">The i_ message.</param>
        /// <param name="i_Args">The i_ args.</param>
        void NotifyColleagues(object i_Message, object i_Args);

        /// <summary>
        /// Un registers this instance.
        /// </summary>
        void UnRegister();

        /// <summary>
        /// Un registers the specified i_ key.
        /// </summary>
        /// <param name="i_Key">The i_ key.</param>
        void UnRegister(object i_Key);

        /// <summary>
        /// Un registers the specified i_ obj.
        /// </summary>
        /// <param name="i_Obj">The i_ obj.</param>
        void UnRegisterObject(object i_Obj);

        /// <summary>
        /// Un registers the callback.
        /// </summary>
        /// <param name="i_Callback">The i_ callback.</param>
        void UnRegister(Action<object> i_Callback);
    }
}
