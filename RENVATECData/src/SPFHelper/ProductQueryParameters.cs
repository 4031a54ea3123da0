using System.Collections.Generic;
using RENVATEC.Data.SPFHelper;

namespace RENVATEC.Data.SPFHelper {
    /// <summary>
    /// This data class provide all the paramters need to query for products.
    /// </summary>
    public class ProductQueryParameters {
        #region Member variables
        /// <summary>
        /// Indicate whether public, private or both public and private data will be exposed
        /// </summary>
        public RENVATECDataScopeTypes DataScope = RENVATECDataScopeTypes.BothPublicPrivateScope;

        /// <summary>
        /// Indicate whether public, private or both public and private data will be exposed
        /// </summary>
        public RENVATECDataAccessTypes AssessType = RENVATECDataAccessTypes.BothPublicPrivateAccess;

        /// <summary>
        /// Product ID
        /// </summary>
        public string ProductID = string.Empty;

        /// <summary>
        /// Product name
        /// </summary>
        public string ProductName = string.Empty;

        /// <summary>
        /// The scope of the product (factory uid )
        /// </summary>
        public List<string> Scopes;

        /// <summary>
        /// Create in days
        /// </summary>
        public string CreateInDays = string.Empty;

        #endregion
    }
}
