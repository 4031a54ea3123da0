namespace RENVATEC.Data.Models
{
    /// <summary>
    /// Defines sensor settings
    /// </summary>
    public class PulseSensorSettings
    {
        /// <summary>
        /// The unique id of the sensor
        /// </summary>
        public string UID { get; set; }
        /// <summary>
        /// The name of the sensor
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// The type of the sensor
        /// </summary>
        public string SensorType { get; set; }
        /// <summary>
        /// The critical tolerance
        /// </summary>
        public PulseTolerance CriticalTolerance { get; set; }
        /// <summary>
        /// The Warning Tolerance
        /// </summary>
        public PulseTolerance WarningTolerance { get; set; }
        /// <summary>
        /// The swing Tolerance 
        /// </summary>
        public PulseTolerance SwingTolerance { get; set; }
        /// <summary>
        /// The measurement rate
        /// </summary>
        public double MeasurementRate { get; set; }
   

    }
}
