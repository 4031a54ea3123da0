/*
 * Holds optional low and high bounds; each stays null until assigned.
 */
namespace RENVATEC.Data
{
    public class PulseTolerance
    {
        public double? LowValue { get; set; }
        public double? HighValue { get; set; }

        public PulseTolerance()
        {
        }
    }
}
