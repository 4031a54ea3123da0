using System;
using System.Linq;
using System.Collections.Generic;
using System.Security.Cryptography;

using RENVATEC.Data;

using SPF.Client;
using SPF.Client.Schema;
using SPF.Client.Schema.Element;
using SPF.Client.Schema.Basic;
using SPF.Client.Schema.Schema.NST;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Enumeration;

namespace RENVATEC.Data
{
    /// <summary>
    /// A drawing linked to a user; no drawing fields are mapped to or from the object.
    /// </summary>
    public class MESDrawing : RENVATECModel
    {
        #region Encapsulation
        public string RENVATECUserName
        {
            get;
            set;
        }
        /// <summary>
        /// Never filled here; the caller has to set this link.
        /// </summary>
        public virtual RENVATECUser RENVATECUser
        {
            get;
            set;
        }

        #endregion

        #region Constructors
        public MESDrawing()
            : base()
        {
            this.Initialize();
        }

        public MESDrawing(string UID)
            : base(UID)
        {
            this.Initialize();
        }

        public MESDrawing(IObject obj)
            : base(obj)
        {
            this.Initialize();
        }
        #endregion

        #region Data Functions
        /// <summary>
        /// Copy data from IObject to this instance
        /// </summary>
        /// <param name="obj">IObject object</param>
        public override void CopyFrom(IObject obj)
        {
        }

        /// <summary>
        /// Copy data from this instance to IObject
        /// </summary>
        /// <param name="obj">IObject object</param>
        /// <returns>Return true if has changes, otherwise, it returns false.</returns>
        public override bool CopyTo(IObject obj)
        {
            bool changed;

            // Only base properties are written back.
            changed = base.CopyTo(obj);

            return changed;
        }
        #endregion

        #region Private Function
        private void Initialize()
        {
        }
        #endregion
    }
}
