using System;

namespace RENVATEC.Data.Models
{
    /// <summary>
    /// Object representation of a VOD Frame
    /// </summary>
    public class UXVODFrame
    {
        /// <summary>
        /// Identifier of the frame
        /// </summary>
        public string frameId { get; set; }
        /// <summary>
        /// Unlike frameId, name has no documentation and no default, so it stays null until it is
        /// set.
        /// </summary>
        public string name { get; set; }
    }
}
