/*
 * Links one machine to one program and keeps both the UIDs and the navigation objects.
 * RENVATECMachine.RENVATECPrograms and RENVATECMachine.Delete reach programs through these
 * relations.
 */
using RENVATECStrings;
using SPF.Client;
using SPF.Client.Actions;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    /// <summary>
    /// The machine program relationship class.
    /// </summary>
    public class RENVATECMachineProgramRel : RENVATECModel
    {
        public RENVATECMachineProgramRel()
            : base()
        {
        }

        /// <summary>
        /// Consructor 
        /// </summary>
        /// <param name="machine"></param>
        /// <param name="program"></param>
        public RENVATECMachineProgramRel(RENVATECMachine machine, RENVATECProgram program)
        {
            // The relation UID is the two UIDs joined directly, so machine "M1" and program "P7"
            // give "M1P7". A null machine or program throws here.
            this.UID = machine.UID + program.UID;
            this.RENVATECMachineUID = machine.UID;
            this.RENVATECProgramUID = program.UID;
            this.RENVATECMachine = machine;
            this.RENVATECProgram = program;
        }
      
        public string RENVATECMachineUID { get; set; }
        public virtual RENVATECMachine RENVATECMachine { get; set; }
        public string RENVATECProgramUID { get; set; }
        public virtual RENVATECProgram RENVATECProgram { get; set; }
    }
}
