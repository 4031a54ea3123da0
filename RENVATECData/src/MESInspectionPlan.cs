/*
 * Maps an inspection plan record between an SPF IObject and six plain string properties. CopyFrom
 * pulls each value from the IMESInspectionPlan interface of the object. CopyTo pushes the same six
 * back, in the same order, after the base fields, so both methods cover one property set.
 */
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
    public class MESInspectionPlan : RENVATECModel
    {
        #region Encapsulation

        public string MESInspectionPlanProcessId { get; set; }
        public string MESInspectionPlanDrawingId { get; set; }
        public string MESInspectionPlanProductCode { get; set; }
        public string MESInspectionPlanRevision { get; set; }
        public string MESInspectionPlanCode { get; set; }
        /// <summary>
        /// MESTaskMaster.MESTaskMasterToolTypes returns this value for its plan, or "0" when the
        /// plan is missing or this value is null or empty.
        /// </summary>
        public string MESInspectionPlanToolType { get; set; }
        #endregion

        #region Constructors
        public MESInspectionPlan()
            : base()
        {
            this.Initialize();
        }

        public MESInspectionPlan(string UID)
            : base(UID)
        {
            this.Initialize();
        }

        public MESInspectionPlan(IObject obj)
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
            Object o;

            // Each read assigns only on a non-null result, so a property that is missing or null
            // on the object leaves the current value in place instead of clearing it. On a fresh
            // instance that value is null.
            o = GetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanProcessId", typeof(string));
            if (o != null)
            {
                MESInspectionPlanProcessId = (string)o;
            }
            o = GetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanDrawingId", typeof(string));
            if (o != null)
            {
                MESInspectionPlanDrawingId = (string)o;
            }
            o = GetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanProductCode", typeof(string));
            if (o != null)
            {
                MESInspectionPlanProductCode = (string)o;
            }
            o = GetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanRevision", typeof(string));
            if (o != null)
            {
                MESInspectionPlanRevision = (string)o;
            }
            o = GetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanCode", typeof(string));
            if (o != null)
            {
                MESInspectionPlanCode = (string)o;
            }
            o = GetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanToolType", typeof(string));
            if (o != null)
            {
                MESInspectionPlanToolType = (string)o;
            }
        }

        /// <summary>
        /// Copy data from this instance to IObject
        /// </summary>
        /// <param name="obj">IObject object</param>
        /// <returns>Return true if has changes, otherwise, it returns false.</returns>
        public override bool CopyTo(IObject obj)
        {
            bool changed;

            // Base fields are written first, and their result seeds the change flag.
            changed = base.CopyTo(obj);

            // The non-short-circuit |= runs every SetPropertyValue call even once changed is
            // already true. The method returns true if the base or any single write reported a
            // change.
            changed |= SetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanProcessId", typeof(string), MESInspectionPlanProcessId);
            changed |= SetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanDrawingId", typeof(string), MESInspectionPlanDrawingId);
            changed |= SetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanProductCode", typeof(string), MESInspectionPlanProductCode);
            changed |= SetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanRevision", typeof(string), MESInspectionPlanRevision);
            changed |= SetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanCode", typeof(string), MESInspectionPlanCode);
            changed |= SetPropertyValue(obj, "IMESInspectionPlan", "MESInspectionPlanToolType", typeof(string), MESInspectionPlanToolType);

            return changed;
        }

        #endregion

        #region Private Function
        /// <summary>
        /// Empty, but every constructor calls it after its base constructor, so setup added here
        /// runs on all three construction paths.
        /// </summary>
        private void Initialize()
        {
        }
        #endregion
    }
}
