/*
 * Describes one sensor: its identity, type and location, its hub by UID, its critical, warning and
 * swing tolerances, its measurement settings, and the state, color and icon used to show it.
 */
namespace RENVATEC.Data {
    public class PulseSensor {

        public string ID { get; set; }
        public string UID { get; set; }
        public string Name { get; set; }
        public string SensorType { get; set; }

        /// <summary>
        /// workcell/position/zone
        /// </summary>
        public string Location { get; set; }

        public PulseSensorStates SensorState { get; set; }
        public string HubUID { get; set; }
        public PulseTolerance CriticalTolerance { get; set; }
        public PulseTolerance WarningTolerance { get; set; }
        public PulseTolerance SwingTolerance { get; set; }
        public double MeasurementRate { get; set; }
        public double DomainValueLow { get; set; }
        public double DomainValueHigh { get; set; }

        public bool IsPersisted { get; set; }
        public bool IsSelected { get; set; }


        // sensor state color e.g. red, yellow, green, gray
        public string SensorStateColor { get; set; }

        // sensor state icon like "fa .fa-clock-o"
        public string SensorIcon { get; set; }

        public PulseSensor() {
            Initialize();
        }
        /// <summary>
        /// A new sensor starts Disconnected with the gray color #777777 and an info icon. This gray
        /// is the same one PulseTypeStates uses for its defaults. Nothing here keeps the color and
        /// icon in step with SensorState, so a caller that changes the state must set the other two
        /// as well.
        /// </summary>
        private void Initialize() {
            SensorState = PulseSensorStates.Disconnected;
            SensorStateColor = "#777777";
            SensorIcon = "fa .fa-info";
        }
    }
}
