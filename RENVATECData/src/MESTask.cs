/*
 * Holds an MES task's status, current loop and tool type as strings, plus links to an inspection
 * plan, a RENVATECProgram and its MESTaskMaster. CopyFrom reads the three strings from the
 * IMESTask interface of an SPF IObject, and CopyTo writes the same three back after the base
 * fields. Neither method reads or writes the three links, so they must be assigned separately.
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
    public class MESTask : RENVATECModel
    {
        #region Encapsulation
        /// <summary>
        /// MESTaskMaster.MESTaskMasterCurrentStatus reports this value for its current task, or
        /// "Ready" when it is null or empty. MESTaskMasterCurrentLoopNo likewise falls back to "0"
        /// for an empty loop.
        /// </summary>
        public string MESTaskStatus { get; set; }
        public string MESTaskCurrentLoop { get; set; }
        /// <summary>
        /// MESTaskMaster.SetCurrentMESTask picks the first task whose tool type equals its
        /// CurrentToolType under ordinal string equality, so this value must match exactly,
        /// including case.
        /// </summary>
        public string MESTaskToolType { get; set; }
        public virtual MESInspectionPlan MESInspectionPlan { get; set; }
        public virtual RENVATECProgram RENVATECProgram { get; set; }
        public virtual MESTaskMaster MESTaskMaster { get; set; }
        #endregion

        #region Constructors
        public MESTask()
            : base()
        {
            this.Initialize();
        }

        public MESTask(string UID)
            : base(UID)
        {
            this.Initialize();
        }

        public MESTask(IObject obj)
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

            // A null result leaves the property unchanged rather than clearing it.
            o = GetPropertyValue(obj, "IMESTask", "MESTaskStatus", typeof(string));
            if (o != null)
            {
                MESTaskStatus = (string)o;
            }
            o = GetPropertyValue(obj, "IMESTask", "MESTaskCurrentLoop", typeof(string));
            if (o != null)
            {
                MESTaskCurrentLoop = (string)o;
            }
            o = GetPropertyValue(obj, "IMESTask", "MESTaskToolType", typeof(string));
            if (o != null)
            {
                MESTaskToolType = (string)o;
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

            // The |= steps below keep every call running and return true if the base or any field
            // write reported a change.
            changed = base.CopyTo(obj);

            changed |= SetPropertyValue(obj, "IMESTask", "MESTaskStatus", typeof(string), MESTaskStatus);
            changed |= SetPropertyValue(obj, "IMESTask", "MESTaskCurrentLoop", typeof(string), MESTaskCurrentLoop);
            changed |= SetPropertyValue(obj, "IMESTask", "MESTaskToolType", typeof(string), MESTaskToolType);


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
