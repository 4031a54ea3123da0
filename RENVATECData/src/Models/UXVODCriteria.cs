using System;

namespace RENVATEC.Data.Models
{
    /// <summary>
    /// Vod Criteria DataModel
    /// </summary>
    public class UXVODCriteria
    {
        /// <summary>
        /// The part number for the part
        /// </summary>
        public string partName { get; set; }

        /// <summary>
        /// The version of the oart
        /// </summary>
        public string partVersion { get; set; }

        /// <summary>
        /// The selection colormap option
        /// </summary>
        public string selectionColorMapOption { get; set; }
       
        /// <summary>
        /// The optional number of transactions
        /// </summary>
        public int numberOfTransactions { get; set; }
        
        /// <summary>
        /// The start datetime of the search
        /// </summary>
        public DateTime? startDate { get; set; }


        /// <summary>
        /// The end datetime of the search
        /// </summary>
        public DateTime? endDate { get; set; }

        /// <summary>
        /// Indicates if the data is compressed or not.
        /// </summary>
        public bool isDataCompressed { get; set; }

        /// <summary>
        /// Returns this object as a string for debugging purposes
        /// </summary>
        /// <returns></returns>
        public string ToString()
        {
            // This method is not an override, because it lacks the override keyword and so hides
            // object.ToString. Calls made through an object reference, including string
            // formatting, still use the default. The dates print as empty when null, and there is
            // no comma before isDataCompressed.
            return string.Format("partName: {0},  partVersion: {1}, selectionColorMapOption: {2}, numberOfTransactions: {3}, startDate: {4}, endDate: {5} isDataCompressed: {6}", partName, partVersion, selectionColorMapOption, numberOfTransactions, startDate, endDate, isDataCompressed);
        }


    }
}
