/*
 * Holds a refresh flag and an integer interval, defaulting to false and 0.
 */
namespace RENVATEC.Data
{
    public class PulseDashboardConfig
    {
        public bool RefreshEnabled { get; set; }
        public int RefreshInterval { get; set; }
        
        public PulseDashboardConfig()
        {
        }
    }
}
