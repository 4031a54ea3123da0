using System.Collections.Generic;

namespace RENVATEC.Data.Models
{
    /// <summary>
    /// Defines a model
    /// </summary>
    public class MMSCADRevision : RENVATECModel
    {
        /// <summary>
        /// Gets or sets the part the revision belongs to
        /// </summary>
        public RENVATECPart RenvatecPart { get; set; }

        /// <summary>
        /// Gets or sets the revision number
        /// </summary>
        public string RevisionNumber { get; set; }

        /// <summary>
        /// Gets or sets the current state
        /// </summary>
        public string RevisionState { get; set; }

        /// <summary>
        /// Gets or sets the cad file location
        /// </summary>
        public string CadFileUrl { get; set; }

        /// <summary>
        /// Gets or sets the inspection plans of the revision
        /// </summary>
        public IList<RENVATECInspectionPlan> InspectionPlans { get; set; }

        /// <summary>
        /// Gets or sets the measurement routines of the revision
        /// </summary>
        public IList<RENVATECMeasurementRoutine> MeasurementRoutines { get; set; }

        /// <summary>
        /// Gets or sets the features of the revision
        /// </summary>
        public IList<RENVATECFeature> Features { get; set; }

        /// <summary>
        /// Gets or sets the datums of the revision
        /// </summary>
        public IList<RENVATECDatum> Datums { get; set; }

        /// <summary>
        /// Gets or sets the dimensions of the revision
        /// </summary>
        public IList<RENVATECDimension> Dimensions { get; set; }

        /// <summary>
        /// Gets or sets the QDAS characteristic ids
        /// </summary>
        public string QdasCharacteristicIds { get; set; }

        /// <summary>
        /// Gets or sets whether the QDAS data is loaded
        /// </summary>
        public bool QdasDataLoaded { get; set; }

        /// <summary>
        /// Gets or sets the product documents of the revision
        /// </summary>
        public IList<RENVATECProdDocument> ProductDocuments { get; set; }
    }
}
