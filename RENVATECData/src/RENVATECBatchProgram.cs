/*
 * Models a batch that groups programs under one machine; it maps no batch-specific values to or
 * from an SPF object.
 */
using System;
using System.Collections.Generic;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    public class RENVATECBatchProgram:RENVATECModel
    {
        public virtual IList<RENVATECProgram> RENVATECPrograms { get; set; }

        public virtual RENVATECMachine RENVATECMachine { get; set; }

        public RENVATECBatchProgram()
        {
            RENVATECPrograms = new List<RENVATECProgram>();
        }

        /// <summary>
        /// Unlike the parameterless constructor, this one does not create the RENVATECPrograms
        /// list.
        /// </summary>
        public RENVATECBatchProgram(IObject obj)
            : base(obj)
        {
        }

        /// <summary>
        /// Reads nothing from obj, so no batch values are loaded here.
        /// </summary>
        public override void CopyFrom(IObject obj)
        {
        }

        public override bool CopyTo(IObject obj)
        {
            return base.CopyTo(obj);
        }
    }
}
