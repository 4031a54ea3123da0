/*
 * Keeps one state and one display color for the machine as a whole and for each of six sensor
 * categories: crash, vibration, temperature, humidity, pressure and light. PulseMachine creates
 * one of these for each new machine in its constructor.
 */
namespace RENVATEC.Data {
    public class PulseTypeStates {
        public PulseSensorStates MachinePulseState { get; set; }
        public PulseSensorStates CrashSensorState { get; set; }
        public PulseSensorStates VibrationSensorState { get; set; }
        public PulseSensorStates TemperatureSensorState { get; set; }
        public PulseSensorStates HumiditySensorState { get; set; }
        public PulseSensorStates PressureSensorState { get; set; }
        public PulseSensorStates LightSensorState { get; set; }


        // sensor state color e.g. red, yellow, green, gray
        public string MachineStateColor { get; set; }
        /// <summary>
        /// Each color pairs with the state of the same category by name only. A caller that changes
        /// a state must set its color too.
        /// </summary>
        public string CrashStateColor { get; set; }
        public string VibrationStateColor { get; set; }
        public string TemperatureStateColor { get; set; }
        public string HumidityStateColor { get; set; }
        public string PressureStateColor { get; set; }
        public string LightStateColor { get; set; }


        public PulseTypeStates() {
            Initialize();
        }
        private void Initialize() {
            MachinePulseState = PulseSensorStates.Disconnected;
            CrashSensorState = PulseSensorStates.Disconnected;
            VibrationSensorState = PulseSensorStates.Disconnected;
            TemperatureSensorState = PulseSensorStates.Disconnected;
            HumiditySensorState = PulseSensorStates.Disconnected;
            PressureSensorState = PulseSensorStates.Disconnected;
            LightSensorState = PulseSensorStates.Disconnected;
            

            // Every color starts at the gray #777777, to match the Disconnected states set just
            // above.
            MachineStateColor = "#777777";
            CrashStateColor = "#777777";
            VibrationStateColor = "#777777";
            TemperatureStateColor = "#777777";
            HumidityStateColor = "#777777";
            PressureStateColor = "#777777";
            LightStateColor = "#777777";
        }
    }
}
