using System;

namespace RENVATEC.Data.Models
{
    /// <summary>
    /// Defines a sensor measurement
    /// </summary>
    public class PulseSensorMeasurement
    {
        /// <summary>
        /// The unique identifier
        /// </summary>
        public string UID { get; set; }
        /// <summary>
        /// the actual measured value
        /// </summary>
        public double MeasuredValue { get; set; }
        /// <summary>
        /// The time stamp
        /// </summary>
        public DateTime TimeStamp { get; set; }
        /// <summary>
        /// An integer representing the state of the sensor
        /// </summary>
        public int SensorState { get; set; }


    }
}
