/*
 * Serves measurement routines for a revision through IMeasurementRoutineRepository.
 * GetMeasurementRoutines ignores its argument and returns null, so callers must handle a null
 * result.
 */
using System.Collections.Generic;
using RENVATEC.Data.Models;

namespace RENVATEC.Data.Repository {
    public class SPFMeasurementRoutineRepository : IMeasurementRoutineRepository {
        #region Implementation of IRepository<SPFMeasurementRoutine>

        public IList<RENVATECMeasurementRoutine> GetMeasurementRoutines(MMSCADRevision i_MmscadRevision) {
            return null;
        }

        #endregion
    }
}
