/*
 * Serves part revisions through IRevisionRepository over a ServerConnect built from the given
 * session. GetRevisions returns a fresh empty list and never null.
 */
using System.Collections.Generic;
using RENVATEC.Data.Models;
using RENVATEC.Data.SPFHelper;
using SPF.Client.Administration;

namespace RENVATEC.Data.Repository {
    public class SPFRevisionRepository : IRevisionRepository {
        private readonly ServerConnect _SPFServerConnect;

        /// <summary>
        /// A null session throws here, because the ServerConnect constructor rejects it.
        /// </summary>
        public SPFRevisionRepository(SPFSession i_SPFSession) {
            _SPFServerConnect = new ServerConnect(i_SPFSession);
        }

        #region Implementation of IRepository<SPFRevision>

        public IList<MMSCADRevision> GetRevisions(RENVATECPart i_RENVATECPart) {
            IList<MMSCADRevision> actualRevisions = new List<MMSCADRevision>();
            return actualRevisions;
        }

        #endregion
    }
}
