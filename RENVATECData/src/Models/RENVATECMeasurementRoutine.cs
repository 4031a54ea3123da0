using System.Collections.Generic;

namespace RENVATEC.Data.Models
{
    /// <summary>
    /// a measurement routine
    /// </summary>
    public class RENVATECMeasurementRoutine : RENVATECModel
    {
        /// <summary>
        /// The cad revision 
        /// </summary>
        public MMSCADRevision RenvatecCadRevision { get; set; }

        /// <summary>
        /// a collection of features in the measurement routine
        /// </summary>
        public IList<RENVATECFeature> Features { get; set; }

        /// <summary>
        /// a collection of datums in the measurment routine
        /// </summary>
        public IList<RENVATECDatum> Datums { get; set; }

        /// <summary>
        /// a collection of dimensions in the measurement routine
        /// </summary>
        public IList<RENVATECDimension> Dimensions { get; set; }
    }
}
