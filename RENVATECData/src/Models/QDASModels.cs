/*
 * These are property bags with no logic. A characteristic points at its part through partId. A
 * chart request gives the chart and size as integers and carries the characteristic itself.
 */
namespace RENVATEC.Data.Models
{
    // The Q-DAS data the web application shows: parts, their characteristics with their status,
    // chart types and a chart request.

    public class QDASPart
    {
        public int id { get; set; }
        public string Name { get; set; }
    }

    public class QDASCharacteristic
    {
        public int charId { get; set; }
        public string name { get; set; }
        public int partId { get; set; }
        public string status { get; set; }
    }

    public class QDASChartType
    {
        public int id { get; set; }
        public string name { get; set; }
        public int smallheight { get; set; }
        public int smallwidth { get; set; }
        public int largeheight { get; set; }
        public int largewidth { get; set; }
    }

    public enum QDASChartSize
    {
        Small,
        Large
    }

    public class QDASChartRequest
    {
        public int Chart { get; set; }
        /// <summary>
        /// Size is an int, not a QDASChartSize. Since Small and Large are declared in that order,
        /// their enum values are 0 and 1.
        /// </summary>
        public int Size { get; set; }
        public int Measurements { get; set; }
        public QDASCharacteristic Characteristic { get; set; }
    }
}
