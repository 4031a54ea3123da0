/*
 * Holds three double interval settings, named in seconds, and a data server address string, none
 * with a set default.
 */
namespace RENVATEC.Data
{
    public class PulseConfig
    {
        public double DataServerProcessingIntervalInSeconds { get; set; }
        public double PulseProcessingIntervalInSeconds { get; set; }
        public double RENVATECWebProcessingIntervalInSeconds { get; set; }
        public string DataServerAddress { get; set; }

        public PulseConfig()
        {
        }
    }
}
