namespace RENVATEC.Data.Models
{
    /// <summary>
    /// A dimension on a feature
    /// </summary>
    public class RENVATECDimension : RENVATECModel
    {
        /// <summary>
        /// The characteristic associated with the dimension
        /// </summary>
        public QDASCharacteristic Characteristic { get; set; }

        /// <summary>
        /// The type of the dimension e.g. diameter, height, width, etc.
        /// </summary>
        public string Type { get; set; }
    }
}
