using System;

namespace RENVATEC.Data
{
    /// <summary>
    /// Exception type that carries only a message, with no inner exception.
    /// </summary>
    public class SmartQualityException : Exception
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="message">Error message</param>
        public SmartQualityException(string message)
            : base(message)
        {
        }
    }
}
