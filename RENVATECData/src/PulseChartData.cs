/*
 * Holds one time-stamped sensor reading as a DateTime and a double.
 */
using System;

namespace RENVATEC.Data
{
    public class PulseChartData
    {
        public DateTime TimeStamp { get; set; }
        public double SensorValue { get; set; }

        public PulseChartData()
        {
        }
    }
}
