/*
 * Link record joining one category to one program, keeping both UIDs and both object references.
 */
namespace RENVATEC.Data
{
    public class RENVATECCategoryProgramRel : RENVATECModel
    {
        public RENVATECCategoryProgramRel()
            : base()
        { }

        /// <summary>
        /// UID is the category UID followed directly by the program UID, so the same pair always
        /// yields the same UID; "A1" and "B2" give "A1B2". A null argument throws when its UID is
        /// read.
        /// </summary>
        public RENVATECCategoryProgramRel(RENVATECCategory category, RENVATECProgram program)
        {
            UID = category.UID + program.UID;

            RENVATECCategoryUID = category.UID;

            RENVATECProgramUID = program.UID;

            RENVATECCategory = category;

            RENVATECProgram = program;
        }

        public string RENVATECCategoryUID { get; set; }
        public virtual RENVATECCategory RENVATECCategory { get; set; }

        public string RENVATECProgramUID { get; set; }
        public virtual RENVATECProgram RENVATECProgram { get; set; }
    }
}
