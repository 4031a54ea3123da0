namespace RENVATEC.Data
{
    using System;

    /// <summary>
    /// Returning the result from Breeze OData query.
    /// </summary>
    public class BreezeQueryResult
    {
        /// <summary>
        /// Gets or sets a value indicating whether the query is success.
        /// </summary>
        public bool IsSuccess { get; set; }

        /// <summary>
        /// Gets or sets the message of the query.
        /// </summary>
        public string Message { get; set; }

        /// <summary>
        /// Gets or sets the uid of the query.
        /// </summary>
        public string UID { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="BreezeQueryResult" /> class.
        /// Constructor.
        /// </summary>
        public BreezeQueryResult()
        {
            // Each result gets a new random GUID so separate results can be told apart.
            this.UID = Guid.NewGuid().ToString();
        }
    }
}
