/*
 * Carries the filter and camera values for one color map request: string ids, a date range, cycle
 * counts, a camera position and target, a four-part orientation, and the lower values and step
 * counts for the negative and positive bands. It only stores the values and computes nothing from
 * them.
 */
namespace RENVATEC.Data.Models
{
    /// <summary>
    /// A set of criteria for a color map
    /// </summary>
    public class ColorMapCriteria
    {
        // Settings the criteria for the ColorMap 
        public string colorMapId { get; set; }
        public string productId { get; set; }
        public string partId { get; set; }
        public string revisionId { get; set; }
        public string colorMapType  { get; set; }
        /// <summary>
        /// Start and end dates are kept as strings, so their format and their parsing are left to
        /// whoever reads them.
        /// </summary>
        public string startDate { get; set; }
        public string endDate { get; set; }
        public int numberCycles { get; set; }
        public int cyclesPerSecond { get; set; }
        public  double positionX { get; set; }
        public double positionY { get; set; }
        public double positionZ { get; set; } 
        public double targetX { get; set; }
        public double targetY { get; set; }
        public double targetZ { get; set; }
        public double orientationW{ get; set; }
        public double orientationX { get; set; }
        public double orientationY { get; set; }
        public double orientationZ { get; set; }
        public double negativeLowerValue { get; set; }
        public double positiveLowerValue { get; set; }
        public  int negativeStepCount { get; set; }
        public  int positiveStepCount { get; set; }



    }






}
