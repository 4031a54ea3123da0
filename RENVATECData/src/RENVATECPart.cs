using System.Collections.Generic;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    /// <summary>
    /// A product (part) of the design management: its document master, and whether it has parts
    /// below it in the assembly.
    /// </summary>
    public class RENVATECPart : RENVATECModel
    {
        public bool HasChildren { get; set; }

        /// <summary>
        /// The parts of its assembly, when the product is read as a tree.
        /// </summary>
        public IList<RENVATECPart> Children { get; set; }

        public RENVATECPart()
        {
        }

        public RENVATECPart(IObject obj)
            : base(obj)
        {
        }

        public override void CopyFrom(IObject obj)
        {
            object value = GetPropertyValue(obj, "IMMSAssembly", "DynProductHasChild", typeof(bool));
            if (value != null) { HasChildren = (bool)value; }
        }
    }
}
