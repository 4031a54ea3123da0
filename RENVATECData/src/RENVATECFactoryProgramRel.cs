/*
 * Link record joining one factory to one program, keeping both UIDs and both object references.
 */
namespace RENVATEC.Data
{
    public class RENVATECFactoryProgramRel : RENVATECModel
    {
        public RENVATECFactoryProgramRel()
            : base()
        { }

        /// <summary>
        /// UID is the factory UID followed directly by the program UID, so a given pair always
        /// yields the same UID. A null factory or program throws when its UID is read.
        /// </summary>
        public RENVATECFactoryProgramRel(RENVATECFactory factory, RENVATECProgram program)
        {
            UID = factory.UID + program.UID;

            RENVATECFactoryUID = factory.UID;

            RENVATECProgramUID = program.UID;

            RENVATECFactory = factory;

            RENVATECProgram = program;
        }

        public string RENVATECFactoryUID { get; set; }
        public virtual RENVATECFactory RENVATECFactory { get; set; }

        public string RENVATECProgramUID { get; set; }
        public virtual RENVATECProgram RENVATECProgram { get; set; }
    }
}
