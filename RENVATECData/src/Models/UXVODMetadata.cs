using System.Collections.Generic;

namespace RENVATEC.Data.Models
{
    /// <summary>
    /// An object represenation of the VODMetadata
    /// </summary>
    public class UXVODMetadata
    {
        /// <summary>
        /// A collection of frames with IDs that represent a VOD
        /// </summary>
        public List<UXVODFrame> vodFrames { get;set; }

        /// <summary>
        /// The CAD ID
        /// </summary>
        public long cadId { get; set; }
        
        /// <summary>
        /// The URL of the CAD Metadata
        /// </summary>
        public string cadMetaDataURL { get; set; }
        
        /// <summary>
        /// The name of the CAD Metadata
        /// </summary>
        public string cadMetaDataName { get; set; }

        /// <summary>
        /// Initializes instances
        /// </summary>
        public UXVODMetadata()
        {
            // Starts every member at a non-null empty value, so callers can add frames or read
            // strings without a null check.
            vodFrames = new List<UXVODFrame>();
            // A cadId of 0 means no CAD ID has been set.
            cadId = 0;
            cadMetaDataURL = "";
            cadMetaDataName = "";
        }
    }
}
