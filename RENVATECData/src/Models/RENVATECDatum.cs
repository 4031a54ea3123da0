using System.Drawing;

namespace RENVATEC.Data.Models
{
    /// <summary>
    /// A datum
    /// </summary>
    public class RENVATECDatum : RENVATECModel
    {
        /// <summary>
        /// The state of the datum
        /// </summary>
        public string Status { get; set; }

        /// <summary>
        /// The datum identifier
        /// </summary>
        public string DatumType { get; set; }

        /// <summary>
        /// The default color of the datum
        /// </summary>
        public Color DefaultColor { get; set; }

        /// <summary>
        /// The datum color if highlighted
        /// </summary>
        public Color HighlightColor { get; set; }

        /// <summary>
        /// The datum color if it is selected
        /// </summary>
        public Color SelectionColor { get; set; }

        /// <summary>
        /// The location of the datum
        /// </summary>
        public double DatumLocation { get; set; }
    }
}
