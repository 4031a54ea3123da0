/*
 * Holds one sensor event: its identifiers, text, time, sensor type and state, plus display colour
 * and icon strings. The constructor sets defaults for the colour and icon, which callers can
 * overwrite afterwards.
 */
using System;

namespace RENVATEC.Data.Models
{
    public class PulseEvent
    {
        public string UID { get; set; }
        public int EventId { get; set; }
        public string EventText { get; set; }
        public DateTime EventDateTime { get; set; }
        public string EventSensorType{ get; set; }
        public PulseSensorStates EventState { get; set; }
        public string SensorStateColor { get; set; }
        public string SensorIcon { get; set; }

        public PulseEvent()
        {
            this.Initialize();
        }

        /// <summary>
        /// Runs before any caller sets properties, so these defaults apply whenever nothing else is
        /// assigned.
        /// </summary>
        void Initialize()
        {
            this.SensorStateColor = "#777777";
            this.SensorIcon = "fa .fa-info";
        }
    }
}
