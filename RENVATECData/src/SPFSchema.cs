namespace RENVATEC.Data
{
    /// <summary>
    /// Breeze schema class.
    /// </summary>
    public class SPFSchema
    {
        /// <summary>
        /// Required SPF product version to use.
        /// </summary>
        public static string RequiredSPFProductVersion = "04.00.00.00801";

        /// <summary>
        /// Required SPF schema version to use. 
        /// </summary>
        public static string RequiredSPFSchemaVersion = "06.00.01.0625";

        /// <summary>
        /// Initializes a new instance of the <see cref="SPFSchema" /> class.
        /// Constructor.
        /// </summary>
        public SPFSchema()
        {
        }
    }
}
