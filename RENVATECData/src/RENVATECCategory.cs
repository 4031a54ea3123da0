using System.Collections.Generic;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    /// <summary>
    /// A category belongs to one factory by RENVATECFactoryUID and links to programs through
    /// RENVATECCategoryProgramRel.
    /// </summary>
    public class RENVATECCategory : RENVATECModel
    {
        public string RENVATECFactoryUID { get; set; }
        public virtual RENVATECFactory RENVATECFactory { get; set; }
        public virtual IList<RENVATECCategoryProgramRel> RENVATECCategoryProgramRels { get; set; }
        public RENVATECCategory()
            : base()
        {
        }
        public RENVATECCategory(IObject obj)
            : base(obj)
        {
        }
    }
}
