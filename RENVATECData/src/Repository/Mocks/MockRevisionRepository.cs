/*
 * Serves a fixed set of sample CAD revisions for a set of parts and filters them by part.
 * GetRevisions calls RevisionData, which builds 31 new revisions on every call, and keeps each
 * revision whose RenvatecPart.UID equals the UID of the part passed in. No state is kept between
 * calls, so an edit to a returned revision does not persist. The inspection plan and measurement
 * routine mocks match against these revision UIDs, so the three mocks together form a chain from
 * part to revision to plan or routine.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using RENVATEC.Data.Models;

namespace RENVATEC.Data.Repository.Mocks
{
    public class MockRevisionRepository : IRevisionRepository
    {
        /// <summary>
        /// Returns null for a null part, and otherwise a new list in sample order that is empty
        /// when no revision matches. For example, ui6 gives revuid9 through revuid13 in that order
        /// and ui1 gives only revuid1. ui13 gives an empty list because no sample part uses the
        /// UIDs ui13 through ui21.
        /// </summary>
        public IList<MMSCADRevision> GetRevisions( RENVATECPart i_RENVATECPart )
        {
            if ( i_RENVATECPart == null )
            {
                return null;
            }

            // A revision with a null RenvatecPart would throw in the filter below, so every sample
            // entry sets one.
            IList<MMSCADRevision> revisions = RevisionData();

            if ( revisions == null )
            {
                return null;
            }

            // Matching compares RenvatecPart.UID strings. Each sample revision creates its own RENVATECPart
            // object, so objects with the same UID are not the same instance. Matching by
            // reference instead would return nothing.
            return revisions.Where( i_Revision => ( i_RENVATECPart.UID == i_Revision.RenvatecPart.UID ) ).ToList();
        }

        /// <summary>
        /// Revision UIDs here are the keys that the plan and routine mocks point to through
        /// RenvatecCadRevision.UID. If you rename one, update those mocks too, or the matching lookups
        /// will come back empty.
        /// </summary>
        public static Collection<MMSCADRevision> RevisionData()
        {
            // Entries are added grouped by part and, within a part, in revision letter order, so a
            // filtered result comes out with the lowest letter first.
            var revisions = new Collection<MMSCADRevision>();

            // Each RENVATECPart is created inline with only UID and Name set. Its other members stay at
            // their defaults.
            var tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui1", Name = "HTS ENCODER" },
                UID = "revuid1",
                Name = "Revision D",
                RevisionNumber = "D",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };

            // Only RenvatecPart, UID, Name, RevisionNumber, RevisionState and CreationDate are
            // set. CadFileUrl, QdasCharacteristicIds and every list, such as InspectionPlans and
            // Features, stay null, and QdasDataLoaded stays false.
            revisions.Add( tempRevision );

            // Name is always "Revision " followed by RevisionNumber, so the same Name repeats
            // across parts and only UID tells revisions apart.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui2", Name = "SCREW, SHCS, M2 x 0.4 SS - DIN 912 / ISO 4762" },
                UID = "revuid2",
                Name = "Revision A",
                RevisionNumber = "A",
                RevisionState = "Released",
                CreationDate = System.DateTime.Now.AddDays( -20 )
            };

            revisions.Add( tempRevision );

            // Every part has exactly one revision in the Current state, and it is the last one
            // added for that part; its earlier revisions are Released or Archived. Here ui2 has A
            // Released and B Current.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui2", Name = "SCREW, SHCS, M2 x 0.4 SS - DIN 912 / ISO 4762" },
                UID = "revuid3",
                Name = "Revision B",
                RevisionNumber = "B",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };

            revisions.Add( tempRevision );

            // Part ui3 has revisions revuid4 and revuid5, which no plan or routine mock points to,
            // so the plan and routine lookups for them come back empty.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui3", Name = "DISK + SHAFT" },
                UID = "revuid4",
                Name = "Revision A",
                RevisionNumber = "A",
                RevisionState = "Released",
                CreationDate = System.DateTime.Now.AddDays( -20 )
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui3", Name = "DISK + SHAFT" },
                UID = "revuid5",
                Name = "Revision B",
                RevisionNumber = "B",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            // Parts with a single revision, such as ui4, are Current from the start and are dated
            // at the current time.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui4", Name = "DISK 050" },
                UID = "revuid6",
                Name = "Revision A",
                RevisionNumber = "A",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            // Every Current revision is dated now and every other revision is backdated, so
            // sorting a part's revisions by CreationDate puts the Current one last. For ui5,
            // revuid7 is 20 days old and revuid8 is dated now.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui5", Name = "SHAFT 012" },
                UID = "revuid7",
                Name = "Revision A",
                RevisionNumber = "A",
                RevisionState = "Released",
                CreationDate = System.DateTime.Now.AddDays( -20 )
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui5", Name = "SHAFT 012" },
                UID = "revuid8",
                Name = "Revision B",
                RevisionNumber = "B",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            // Part ui6 has five revisions, A, B, C, D and F, with no E. Their dates step back 20,
            // 15, 10 and 5 days and then now, so date order matches letter order.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui6", Name = "ENCODER HOUSING" },
                UID = "revuid9",
                Name = "Revision A",
                RevisionNumber = "A",
                RevisionState = "Archived",
                CreationDate = System.DateTime.Now.AddDays( -20 )
            };
            revisions.Add( tempRevision );

            // Within part ui6, only revuid9 has plans and routines in the other mocks and revuid13
            // has a routine; revuid10 through revuid12 have neither.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui6", Name = "ENCODER HOUSING" },
                UID = "revuid10",
                Name = "Revision B",
                RevisionNumber = "B",
                RevisionState = "Archived",
                CreationDate = System.DateTime.Now.AddDays( -15 )
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui6", Name = "ENCODER HOUSING" },
                UID = "revuid11",
                Name = "Revision C",
                RevisionNumber = "C",
                RevisionState = "Archived",
                CreationDate = System.DateTime.Now.AddDays( -10 )
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui6", Name = "ENCODER HOUSING" },
                UID = "revuid12",
                Name = "Revision D",
                RevisionNumber = "D",
                RevisionState = "Released",
                CreationDate = System.DateTime.Now.AddDays( -5 )
            };
            revisions.Add( tempRevision );

            // revuid13 is referenced by the measurement routine mock but not by the inspection
            // plan mock.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui6", Name = "ENCODER HOUSING" },
                UID = "revuid13",
                Name = "Revision F",
                RevisionNumber = "F",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            // ui7 has one revision. ui8 below has three: A and B Released, then C Current.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui7", Name = "DIAPHRAGM 50" },
                UID = "revuid14",
                Name = "Revision A",
                RevisionNumber = "A",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            // For ui8, A is backdated 17 days, B 5 days and C is dated now, so the spacing of
            // dates differs from part to part.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui8", Name = "SLIPRING ASSEMBLY" },
                UID = "revuid15",
                Name = "Revision A",
                RevisionNumber = "A",
                RevisionState = "Released",
                CreationDate = System.DateTime.Now.AddDays( -17 )
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui8", Name = "SLIPRING ASSEMBLY" },
                UID = "revuid16",
                Name = "Revision B",
                RevisionNumber = "B",
                RevisionState = "Released",
                CreationDate = System.DateTime.Now.AddDays( -5 )
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui8", Name = "SLIPRING ASSEMBLY" },
                UID = "revuid17",
                Name = "Revision C",
                RevisionNumber = "C",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            // Parts ui9 to ui12 each follow the same two-step pattern: an A revision that is
            // Released and backdated, then a B revision that is Current and dated now.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui9", Name = "SLIP RING ASSEMBLY, RA7" },
                UID = "revuid18",
                Name = "Revision A",
                RevisionNumber = "A",
                RevisionState = "Released",
                CreationDate = System.DateTime.Now.AddDays( -5 )
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui9", Name = "SLIP RING ASSEMBLY, RA7" },
                UID = "revuid19",
                Name = "Revision B",
                RevisionNumber = "B",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            // ui10's revisions have the same layout as ui9's apart from names and UIDs.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui10", Name = "SLIP RING 18 WIRE 28 GAUGE" },
                UID = "revuid20",
                Name = "Revision A",
                RevisionNumber = "A",
                RevisionState = "Released",
                CreationDate = System.DateTime.Now.AddDays( -5 )
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui10", Name = "SLIP RING 18 WIRE 28 GAUGE" },
                UID = "revuid21",
                Name = "Revision B",
                RevisionNumber = "B",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            // The A revision of this part is backdated 3 days, the shortest gap in the data.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui11", Name = "O RING" },
                UID = "revuid22",
                Name = "Revision A",
                RevisionNumber = "A",
                RevisionState = "Released",
                CreationDate = System.DateTime.Now.AddDays( -3 )
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui11", Name = "O RING" },
                UID = "revuid23",
                Name = "Revision B",
                RevisionNumber = "B",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui12", Name = "SLIP RING PIPE" },
                UID = "revuid24",
                Name = "Revision A",
                RevisionNumber = "A",
                RevisionState = "Released",
                CreationDate = System.DateTime.Now.AddDays( -10 )
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui12", Name = "SLIP RING PIPE" },
                UID = "revuid25",
                Name = "Revision B",
                RevisionNumber = "B",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            // From here the part UIDs jump to ui22. Each of these six parts has a single revision
            // numbered A01 and set to Current.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui22", Name = "NCA7-5-18865" },
                UID = "revuid26",
                Name = "Revision A01",
                RevisionNumber = "A01",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui23", Name = "ROMER-DOWL-PIN-METRIC" },
                UID = "revuid27",
                Name = "Revision A01",
                RevisionNumber = "A01",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui24", Name = "ROMER-SCHS-METRIC" },
                UID = "revuid28",
                Name = "Revision A01",
                RevisionNumber = "A01",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui25", Name = "NCA7-5-18757" },
                UID = "revuid29",
                Name = "Revision A01",
                RevisionNumber = "A01",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            // Like the other A01 entries, this one is dated now, which ties CreationDate to the
            // moment RevisionData runs.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui26", Name = "NCA7-6-18791" },
                UID = "revuid30",
                Name = "Revision A01",
                RevisionNumber = "A01",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );

            // revuid31 is the highest revision UID. A new entry needs a UID that no other sample
            // uses, because lookups in the other mocks match by UID alone.
            tempRevision = new MMSCADRevision()
            {
                RenvatecPart = new RENVATECPart() { UID = "ui27", Name = "NCA7-7-18188" },
                UID = "revuid31",
                Name = "Revision A01",
                RevisionNumber = "A01",
                RevisionState = "Current",
                CreationDate = System.DateTime.Now
            };
            revisions.Add( tempRevision );



            // The returned Collection implements IList, which lets GetRevisions assign it
            // directly. It lives only in a local variable until it is returned, so no other caller
            // shares it.
            return revisions;
        }

    }
}
