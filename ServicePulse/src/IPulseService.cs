using RENVATEC.Data;
using System.Collections.Generic;

namespace RENVATEC.Service.Interfaces
{
    /// <summary>
    /// Pulse settings and machine sensor summaries, as the web controllers use them.
    /// </summary>
    public interface IPulseService
    {
        PulseConfig GetPulseConfig(string pulseProcessingInterval, string renvatecWebProcessingInterval,
                                   string dataServerProcessingInterval, string dataServerName, string dataServerSiteName);
        PulseTypeStates GetMachineSensorStates(IList<PulseSensor> sensorsList);
        PulseDashboardConfig GetPulseDashboardConfig(string pulseDashboardRefreshEnabled, string pulseDashboardRefreshInterval);
    }
}
