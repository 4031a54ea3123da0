/*
 * Represents a role as a RENVATECModel with no properties of its own. Each of the three
 * constructors forwards to the matching base constructor and then calls the empty Initialize.
 * CopyFrom and CopyTo are inherited from the base unchanged.
 */
using RENVATEC.Data;
using RENVATEC.Unity;

using SPF.Client;
using SPF.Client.Schema;
using SPF.Client.Schema.Element;
using SPF.Client.Schema.Basic;
using SPF.Client.Schema.Schema.NST;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    public class RENVATECRole : RENVATECModel
    {

        #region Constructors
        public RENVATECRole()
            : base()
        {
            this.Initialize();
        }

        public RENVATECRole(string strUID)
            : base(strUID)
        {
            this.Initialize();
        }

        public RENVATECRole(IObject obj)
            : base(obj) 
        {
            this.Initialize();
        }
        #endregion

        #region Private Function
        private void Initialize()
        {
        } 
        #endregion
    }
}
