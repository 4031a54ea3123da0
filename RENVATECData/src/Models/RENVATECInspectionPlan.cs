using System;
using System.Collections.Generic;

namespace RENVATEC.Data.Models
{
    /// <summary>
    /// An inspection plan    
    /// </summary>
    public class RENVATECInspectionPlan : RENVATECModel
    {
        /// <summary>
        /// The type of data in the inspection plan
        /// </summary>
        public string DataType { get; set; }

        /// <summary>
        /// The release version of the inspection plan
        /// </summary>
        public string Version { get; set; }

        /// <summary>
        /// Gets or sets the cad revision
        /// </summary>
        public MMSCADRevision RenvatecCadRevision { get; set; }

        /// <summary>
        /// A collection of features associated with the inspection plan
        /// </summary>
        public IList<RENVATECFeature> Features { get; set; }

        /// <summary>
        /// A collection of datums associated with the inspection plan
        /// </summary>
        public IList<RENVATECDatum> Datums { get; set; }

        /// <summary>
        /// A collection of dimensions associated with the inspection plan
        /// </summary>
        public IList<RENVATECDimension> Dimensions { get; set; }

        /// <summary>
        /// A collection of files associated with the inspection plan
        /// </summary>
        public IList<RENVATECFile> Files { get; set; }
    }
}
