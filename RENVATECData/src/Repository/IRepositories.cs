/*
 * Three lookups chain from a part to its CAD revisions, and from one revision to its measurement
 * routines or to its inspection plans; each lookup returns a list.
 */
using System.Collections.Generic;
using RENVATEC.Data.Models;

namespace RENVATEC.Data.Repository
{
    public interface IRevisionRepository
    {
        IList<MMSCADRevision> GetRevisions(RENVATECPart i_RENVATECPart);
    }

    public interface IMeasurementRoutineRepository
    {
        IList<RENVATECMeasurementRoutine> GetMeasurementRoutines(MMSCADRevision i_MmscadRevision);
    }

    public interface IInspectionPlanRepository
    {
        IList<RENVATECInspectionPlan> GetInspectionPlans(MMSCADRevision i_MmscadRevision);
    }
}
