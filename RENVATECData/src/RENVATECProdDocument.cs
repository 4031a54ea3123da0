/*
 * Maps a production document model to and from an SPF object, carrying one string, the document
 * version, on the IMMSProdDocument interface on top of what the base model copies.
 */
using System;
using System.Linq;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using SPF.Client.Schema.Collection;

namespace RENVATEC.Data 
{
    public class RENVATECProdDocument:RENVATECModel
    {
        public string RENVATECProdDocVersion { get; set; }

        #region Constructors

        public RENVATECProdDocument()
        {
            this.Initialize();
        }

        public RENVATECProdDocument(string strUID)
            : base(strUID)
        {
            this.Initialize();
        }

        public RENVATECProdDocument(IObject obj) : base(obj)
        {
            this.Initialize();
        }
        #endregion

        /// <summary>
        /// Copies from the specified obj.
        /// </summary>
        /// <param name="obj">The obj.</param>
        public override void CopyFrom(IObject obj)
        {
            object valUserProperty;

            // A missing value leaves the current version unchanged rather than clearing it.
            valUserProperty = this.GetPropertyValue(obj, "IMMSProdDocument", "RENVATECProdDocVersion", typeof(string));
            if (valUserProperty != null)
            {
                this.RENVATECProdDocVersion = (String)valUserProperty;
            }
        }

        /// <summary>
        /// Copies to.
        /// </summary>
        /// <param name="obj">The obj.</param>
        /// <returns></returns>
        public override bool CopyTo(IObject obj)
        {
            // The base properties are written first. The non-short-circuit | makes sure the
            // version is still written when the base already reported a change, and the result is
            // true if either write changed something.
            bool changed = base.CopyTo(obj);
            changed = changed | this.SetPropertyValue(obj, "IMMSProdDocument", "RENVATECProdDocVersion", typeof(string), this.RENVATECProdDocVersion);

            return changed;
        }

        private void Initialize()
        {
        }
    }
}
