using System.Collections.Generic;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    /// <summary>
    /// A group belongs to one factory and links to programs through RENVATECGroupProgramRel.
    /// </summary>
    public class RENVATECGroup:RENVATECModel
    {
        public string RENVATECFactoryUID { get; set; }
        public virtual RENVATECFactory RENVATECFactory { get; set; }
        public virtual IList<RENVATECGroupProgramRel> RENVATECGroupProgramRels { get; set; }

        public RENVATECGroup()
            : base()
        { }

        public RENVATECGroup(IObject obj)
            : base(obj)
        { }
    }
}
