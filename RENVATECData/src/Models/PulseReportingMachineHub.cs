namespace RENVATEC.Data.Models
{
    /// <summary>
    /// Defines a machine and hub uid for Pulse Reporting
    /// </summary>
    public class PulseReportingMachineHub
    {
        /// <summary>
        /// The name of the machine
        /// </summary>
        public string MachineName { get; set; }
        /// <summary>
        /// The hub id
        /// </summary>
        public string HubUID { get; set; }
    }

}
