using System;

namespace RENVATEC.Data.Models
{
    /// <summary>
    /// Defines a pulse event report
    /// </summary>
    public class PulseEventReport
    {
        /// <summary>
        /// The machine
        /// </summary>
        public string Machine { get; set; }

        /// <summary>
        /// description of the event
        /// </summary>
        public string EventDescription { get; set; }

        /// <summary>
        /// Text of the event
        /// </summary>
        public string EventText { get; set; }
        
        /// <summary>
        /// Date and time of the event
        /// </summary>
        public DateTime EventDateTime { get; set; }
    }
}
