/*
 * Serves inspection plans for a revision through IInspectionPlanRepository. GetInspectionPlans
 * ignores its argument and returns null, so callers must check for null.
 */
using System.Collections.Generic;
using RENVATEC.Data.Models;

namespace RENVATEC.Data.Repository {
    public class SPFInspectionPlanRepository : IInspectionPlanRepository {
        #region Implementation of IRepository<SPFInspectionPlan>

        public IList<RENVATECInspectionPlan> GetInspectionPlans(MMSCADRevision i_MmscadRevision) {
            return null;
        }

        #endregion
    }
}
