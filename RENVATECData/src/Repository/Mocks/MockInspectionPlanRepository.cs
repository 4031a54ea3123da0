/*
 * Serves a fixed set of sample inspection plans and filters them by CAD revision.
 * GetInspectionPlans calls InspectionPlanData, which builds ten new plans on every call, and keeps
 * each plan whose RenvatecCadRevision.UID equals the UID of the revision passed in. The class
 * keeps no state between calls, so a change a caller makes to a returned plan is gone on the next
 * call. The revision UIDs used here match entries in MockRevisionRepository.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using RENVATEC.Data.Models;

namespace RENVATEC.Data.Repository.Mocks
{
    public class MockInspectionPlanRepository : IInspectionPlanRepository
    {

        /// <summary>
        /// Returns null for a null revision, and otherwise a new list in sample order that is empty
        /// when no plan matches. For example, revuid3 gives ipuid3 then ipuid4, and revuid4 gives
        /// an empty list. A revision whose UID is null also gives an empty list, because the string
        /// comparison never matches a UID that is set.
        /// </summary>
        public IList<RENVATECInspectionPlan> GetInspectionPlans( MMSCADRevision i_MmscadRevision )
        {
            if ( i_MmscadRevision == null )
            {
                return null;
            }

            IList<RENVATECInspectionPlan> plans = InspectionPlanData();

            if ( plans == null )
            {
                return null;
            }

            // Each plan must have a non-null RenvatecCadRevision, or this lambda throws
            // NullReferenceException while the list is being built.
            return plans.Where( i_Plan => ( i_MmscadRevision.UID == i_Plan.RenvatecCadRevision.UID ) ).ToList();
        }

        /// <summary>
        /// Returned as a Collection, which implements IList, so GetInspectionPlans can assign it
        /// directly. Revisions revuid3, revuid8 and revuid9 get two plans each, and revuid1,
        /// revuid2, revuid6 and revuid7 get one each.
        /// </summary>
        public static Collection<RENVATECInspectionPlan> InspectionPlanData()
        {
            var inspectionPlans = new Collection<RENVATECInspectionPlan>();
            // Only this first plan is backdated, to 20 days before the call. The rest take the
            // current time, so their dates shift with every call.
            var newIp = new RENVATECInspectionPlan
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid1" },
                UID = "ipuid1",
                Name = "Revision D - Inspection Plan 1",
                CreationDate = System.DateTime.Now.AddDays( -20 )
            };
            inspectionPlans.Add( newIp );

            // newIp is reassigned for each entry, but each object was added before the
            // reassignment, so the collection holds distinct plans.
            newIp = new RENVATECInspectionPlan
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid2" },
                UID = "ipuid2",
                Name = "Revision A - Inspection Plan 1",
                CreationDate = System.DateTime.Now
            };
            inspectionPlans.Add( newIp );

            newIp = new RENVATECInspectionPlan
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid3" },
                UID = "ipuid3",
                Name = "Revision B - Inspection Plan 1",
                CreationDate = System.DateTime.Now
            };
            inspectionPlans.Add( newIp );

            newIp = new RENVATECInspectionPlan
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid3" },
                UID = "ipuid4",
                Name = "Revision B - Inspection Plan 2",
                CreationDate = System.DateTime.Now
            };
            inspectionPlans.Add( newIp );

            newIp = new RENVATECInspectionPlan
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid6" },
                UID = "ipuid5",
                Name = "Revision A - Inspection Plan 1",
                CreationDate = System.DateTime.Now
            };
            inspectionPlans.Add( newIp );

            newIp = new RENVATECInspectionPlan
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid7" },
                UID = "ipuid6",
                Name = "Revision A - Inspection Plan 1",
                CreationDate = System.DateTime.Now
            };
            inspectionPlans.Add( newIp );

            newIp = new RENVATECInspectionPlan
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid8" },
                UID = "ipuid7",
                Name = "Revision B - Inspection Plan 1",
                CreationDate = System.DateTime.Now
            };
            inspectionPlans.Add( newIp );

            newIp = new RENVATECInspectionPlan
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid8" },
                UID = "ipuid8",
                Name = "Revision B - Inspection Plan 2",
                CreationDate = System.DateTime.Now
            };
            inspectionPlans.Add( newIp );

            newIp = new RENVATECInspectionPlan
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid9" },
                UID = "ipuid9",
                Name = "Revision A - Inspection Plan 1",
                CreationDate = System.DateTime.Now
            };
            inspectionPlans.Add( newIp );

            newIp = new RENVATECInspectionPlan
            {
                RenvatecCadRevision = new MMSCADRevision() { UID = "revuid9" },
                UID = "ipuid10",
                Name = "Revision A - Inspection Plan 2",
                CreationDate = System.DateTime.Now
            };
            inspectionPlans.Add( newIp );

            return inspectionPlans;
        }


    }
}
