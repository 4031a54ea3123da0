/*
 * Holds a usage record: start and end times, a purpose string and a link to a
 * RENVATECLoginKindRecord. CopyFrom reads the three values from the IMMSUsingRecord interface of
 * an SPF IObject. CopyTo passes only the base fields, so this class reads these values in but does
 * not write them back. Neither method sets the login kind link.
 */
using System;

using SPF.Client;
using SPF.Client.Schema;
using SPF.Client.Schema.Element;
using SPF.Client.Schema.Basic;
using SPF.Client.Schema.Schema.NST;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Enumeration;

namespace RENVATEC.Data
{
    public class RENVATECUsingRecord : RENVATECModel
    {
        #region Encapsulation
        public DateTime RENVATECUsingStartTime
        {
            get;
            set;
        }
        public DateTime RENVATECUsingEndTime
        {
            get;
            set;
        }
        public string RENVATECUsingPurpose
        {
            get;
            set;
        }
        public virtual RENVATECLoginKindRecord RENVATECLoginKindRecord
        {
            get;
            set;
        } 
        #endregion

        #region Constructors
        public RENVATECUsingRecord()
            : base()
        {
            this.Initialize();
        }

        public RENVATECUsingRecord(string strUID)
            : base(strUID)
        {
            this.Initialize();
        }

        public RENVATECUsingRecord(IObject obj)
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

            // DateTime is a value type, so when the read returns null the time keeps its current
            // value. On a fresh instance that value is DateTime.MinValue, not null.
            o = GetPropertyValue(obj, "IMMSUsingRecord", "RENVATECUsingStartTime", typeof(DateTime));
            if (o != null)
            {
                RENVATECUsingStartTime = (DateTime)o;
            }

            o = GetPropertyValue(obj, "IMMSUsingRecord", "RENVATECUsingEndTime", typeof(DateTime));
            if (o != null)
            {
                RENVATECUsingEndTime = (DateTime)o;
            }

            // A null purpose likewise leaves the previous string in place.
            o = GetPropertyValue(obj, "IMMSUsingRecord", "RENVATECUsingPurpose", typeof(string));
            if (o != null)
            {
                RENVATECUsingPurpose = (string)o;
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

            // The result is just the base change flag; no field of this class affects it.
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
