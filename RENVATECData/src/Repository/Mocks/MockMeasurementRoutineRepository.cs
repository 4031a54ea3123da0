/*
 * Serves a fixed set of sample measurement routines and filters them by CAD revision, in the same
 * way as the inspection plan mock. GetMeasurementRoutines calls this file's InspectionPlanData,
 * which builds eleven new routines on every call, and keeps each routine whose
 * RenvatecCadRevision.UID equals the given revision's UID. No state is shared between calls. The
 * first ten routines follow the same revision pattern as the sample inspection plans, and the
 * eleventh adds one for revuid13.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using RENVATEC.Data.Models;

namespace RENVATEC.Data.Repository.Mocks
{
    public class MockMeasurementRoutineRepository : IMeasurementRoutineRepository
    {
        /// <summary>
        /// Returns null for a null revision, and otherwise a new list in sample order that is empty
        /// when nothing matches. For example, revuid8 gives mruid7 then mruid8, revuid13 gives
        /// mruid11, and revuid4 gives an empty list.
        /// </summary>
        public IList<RENVATECMeasurementRoutine> GetMeasurementRoutines( MMSCADRevision i_MmscadRevision )
        {
            if ( i_MmscadRevision == null )
            {
                return null;
            }

            // The routine list comes from a method named InspectionPlanData, but that method
            // builds RENVATECMeasurementRoutine objects, not inspection plans.
            IList<RENVATECMeasurementRoutine> routines = InspectionPlanData();

            if ( routines == null )
            {
                return null;
            }

            // A routine whose RenvatecCadRevision is null would throw here, so every sample entry must
            // set it.
            return routines.Where( i_Routine => ( i_MmscadRevision.UID == i_Routine.RenvatecCadRevision.UID ) ).ToList();
        }

        /// <summary>
        /// Public and static, so it can be called without an instance. Each entry gets a new
        /// MMSCADRevision that holds only a UID, so a routine is linked to its revision by the UID
        /// string alone and not by object.
        /// </summary>
        public static Collection<RENVATECMeasurementRoutine> InspectionPlanData()
        {
            var i_measurementRoutines = new Collection<RENVATECMeasurementRoutine>();

            // The first routine is backdated 20 days. Every other routine takes the current time
            // when the method runs.
            var newPlan = new RENVATECMeasurementRoutine
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid1" },
                UID = "mruid1",
                Name = "Revision D - Measurement Routine 1",
                CreationDate = System.DateTime.Now.AddDays( -20 )

            };

            // newPlan is reused for the next entry only after this Add, so each routine in the
            // collection is a separate object.
            i_measurementRoutines.Add( newPlan );

            newPlan = new RENVATECMeasurementRoutine
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid2" },
                UID = "mruid2",
                Name = "Revision A - Measurement Routine 1",
                CreationDate = System.DateTime.Now
            };

            i_measurementRoutines.Add( newPlan );

            newPlan = new RENVATECMeasurementRoutine
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid3" },
                UID = "mruid3",
                Name = "Revision B - Measurement Routine 1",
                CreationDate = System.DateTime.Now
            };

            i_measurementRoutines.Add( newPlan );

            newPlan = new RENVATECMeasurementRoutine
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid3" },
                UID = "mruid4",
                Name = "Revision B - Measurement Routine 2",
                CreationDate = System.DateTime.Now
            };

            i_measurementRoutines.Add( newPlan );

            // No routine points at revuid4 or revuid5, so those revisions get an empty list.
            newPlan = new RENVATECMeasurementRoutine
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid6" },
                UID = "mruid5",
                Name = "Revision A - Measurement Routine 1",
                CreationDate = System.DateTime.Now
            };

            i_measurementRoutines.Add( newPlan );

            newPlan = new RENVATECMeasurementRoutine
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid7" },
                UID = "mruid6",
                Name = "Revision A - Measurement Routine 1",
                CreationDate = System.DateTime.Now
            };

            i_measurementRoutines.Add( newPlan );

            newPlan = new RENVATECMeasurementRoutine
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid8" },
                UID = "mruid7",
                Name = "Revision B - Measurement Routine 1",
                CreationDate = System.DateTime.Now
            };

            i_measurementRoutines.Add( newPlan );

            newPlan = new RENVATECMeasurementRoutine
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid8" },
                UID = "mruid8",
                Name = "Revision B - Measurement Routine 2",
                CreationDate = System.DateTime.Now
            };

            i_measurementRoutines.Add( newPlan );

            newPlan = new RENVATECMeasurementRoutine
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid9" },
                UID = "mruid9",
                Name = "Revision A - Measurement Routine 1",
                CreationDate = System.DateTime.Now
            };

            i_measurementRoutines.Add( newPlan );

            newPlan = new RENVATECMeasurementRoutine
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid9" },
                UID = "mruid10",
                Name = "Revision A - Measurement Routine 2",
                CreationDate = System.DateTime.Now
            };

            i_measurementRoutines.Add( newPlan );

            // This is the only routine for revuid13, and the inspection plan mock has no plan for
            // that revision. For revuid13 the routine lookup therefore returns one entry while the
            // plan lookup returns none.
            newPlan = new RENVATECMeasurementRoutine
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid13" },
                UID = "mruid11",
                Name = "Revision F - Measurement Routine 1A",
                CreationDate = System.DateTime.Now
            };

            i_measurementRoutines.Add( newPlan );

            // The collection is returned in insertion order, and the filtered list keeps that
            // order.
            return i_measurementRoutines;
        }
    }
}
