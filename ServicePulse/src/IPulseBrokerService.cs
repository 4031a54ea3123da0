using RENVATEC.Data;
using System.Collections.Generic;

namespace RENVATEC.Service.Interfaces
{
    /// <summary>
    /// The client of the Pulse broker (the edge client service) that reports the sensors' live states.
    /// </summary>
    public interface IPulseBrokerService
    {
        bool enabled { get; set; }
        string bindingType { get; set; }
        string serverName { get; set; }
        string portNumber { get; set; }
        string siteName { get; set; }
        void connect();
        IList<PulseSensor> GetSensorStates(IList<PulseSensor> sensors);
        IList<PulseHub> GetAvailablePulseHubs();
        IList<RENVATECStatus> GetPulseBrokerStatusMessages();
    }
}
