/*
 * Link record joining one group to one program, keeping both UIDs and both object references.
 */
namespace RENVATEC.Data
{
    public class RENVATECGroupProgramRel : RENVATECModel
    {
        public RENVATECGroupProgramRel()
            : base()
        { }

        /// <summary>
        /// UID is the group UID followed directly by the program UID, so a given pair always yields
        /// the same UID. A null argument throws when its UID is read.
        /// </summary>
        public RENVATECGroupProgramRel(RENVATECGroup group, RENVATECProgram program)
        {
            UID = group.UID + program.UID;

            RENVATECGroupUID = group.UID;

            RENVATECProgramUID = program.UID;

            RENVATECGroup = group;

            RENVATECProgram = program;
        }

        public string RENVATECGroupUID { get; set; }
        public virtual RENVATECGroup RENVATECGroup { get; set; }

        public string RENVATECProgramUID { get; set; }
        public virtual RENVATECProgram RENVATECProgram { get; set; }
    }
}
