using System.Collections.Generic;
using System.Drawing;

namespace RENVATEC.Data.Models
{
    /// <summary>
    /// a feature
    /// </summary>
    public class RENVATECFeature : RENVATECModel
    {
        /// <summary>
        /// The state of the feature
        /// </summary>
        public string Status { get; set; }

        /// <summary>
        /// The type of feature
        /// </summary>
        public string FeatureType { get; set; }

        /// <summary>
        /// The default color of the feature
        /// </summary>
        public Color DefaultColor { get; set; }

        /// <summary>
        /// The color of the feature if it is highlighted
        /// </summary>
        public Color HighlightColor { get; set; }

        /// <summary>
        /// The color of the feature if it is selected
        /// </summary>
        public Color SelectionColor { get; set; }

        /// <summary>
        /// base location of the feature
        /// </summary>
        public RENVATEC3DPoint Location { get; set; }

        /// <summary>
        /// The direction the feature is evaluated in
        /// </summary>
        public RENVATEC3DVector Direction { get; set; }

        /// <summary>
        /// A collection of dimensions to associate with the feature
        /// </summary>
        public IList<RENVATECDimension> Dimensions { get; set; }
    }
}
