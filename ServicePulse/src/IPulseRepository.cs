/*
 * Contract for the data-layer side of Pulse settings: the settings arrive as strings and come back
 * as config objects, and sensor lists are turned into sensor state summaries.
 */
using RENVATEC.Data.Models;
using System.Collections.Generic;

namespace RENVATEC.Data.Interfaces
{
    /// <summary>
    /// Pulse configuration parsing and sensor state summaries, as PulseService passes them on.
    /// </summary>
    public interface IPulseRepository
    {
        /// <summary>
        /// Takes the data server as one address, where IPulseService.GetPulseConfig takes its name
        /// and site name separately.
        /// </summary>
        PulseConfig GetPulseConfig(string pulseProcessingInterval, string renvatecWebProcessingInterval,
                                   string dataServerProcessingInterval, string dataServerAddress);
        PulseSensor UpdateSensorSettings(PulseSensor currentSensor, PulseSensorSettings sensorSettings);
        PulseTypeStates GetMachineSensorStates(IList<PulseSensor> sensorsList);
        PulseDashboardConfig GetPulseDashboardConfig(string pulseDashboardRefreshEnabled, string pulseDashboardRefreshInterval);
    }
}
