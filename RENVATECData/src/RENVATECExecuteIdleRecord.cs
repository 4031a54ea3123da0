using System;
using System.Linq;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Collection;

namespace RENVATEC.Data 
{
    /// <summary>
    /// Represents downtime or idle record for RENVATECExecuteRecord.
    /// </summary>
    public class RENVATECExecuteIdleRecord:RENVATECModel
    {
        /// <summary>
        /// The start time of the idle period.
        /// </summary>
        public DateTime RENVATECExecuteIdleStartTime
        {
            get;
            set;
        }

        /// <summary>
        /// The end time of the idle period.
        /// </summary>
        public DateTime RENVATECExecuteIdleEndTime
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets RENVATECExecuteRecord.
        /// </summary>
        public virtual RENVATECExecuteRecord RENVATECExecuteRecord
        {
            get;
            set;
        }

        #region Constructor
        /// <summary>
        /// Constructor
        /// </summary>
        public RENVATECExecuteIdleRecord()
        {
            this.Initialize();
        }

        /// <summary>
        /// Constructor for RENVATECExecuteIdleRecord.
        /// </summary>
        /// <param name="strUID">As UID.</param>
        public RENVATECExecuteIdleRecord(string strUID)
            : base(strUID)
        {
            this.Initialize();
        }

        /// <summary>
        /// Constructor with parameter.
        /// </summary>
        /// <param name="obj">The IObject for this model.</param>
        public RENVATECExecuteIdleRecord(IObject obj) : base(obj)
        {
            this.Initialize();
        }
        #endregion

        /// <summary>
        /// Copies object from obj into this object.
        /// </summary>
        /// <param name="obj">The obeject to copy from.</param>
        public override void CopyFrom(IObject obj)
        {
            object valUserProperty;

            // Missing time values are left as they are, which for a new model means
            // DateTime.MinValue.
            valUserProperty = this.GetPropertyValue(obj, "IMMSExecuteIdleRecord", "RENVATECExecuteIdleStartTime", typeof(System.DateTime));
            if (valUserProperty != null)
            {
                this.RENVATECExecuteIdleStartTime = (DateTime)valUserProperty;
            }

            valUserProperty = this.GetPropertyValue(obj, "IMMSExecuteIdleRecord", "RENVATECExecuteIdleEndTime", typeof(System.DateTime));
            if (valUserProperty != null)
            {
                this.RENVATECExecuteIdleEndTime = (DateTime)valUserProperty;
            }
        }

        /// <summary>
        /// Copies object attributes to IObject object attributes.
        /// </summary>
        /// <param name="obj">IObject object attributes.</param>
        /// <returns>True for success. False otherwise.</returns>
        public override bool CopyTo(IObject obj)
        {
            // The base properties and the idle times are written. The record link is read from
            // the store but never written back here.
            bool changed = base.CopyTo(obj);

            changed |= SetPropertyValue(obj, "IMMSExecuteIdleRecord", "RENVATECExecuteIdleStartTime", typeof(DateTime), RENVATECExecuteIdleStartTime);
            changed |= SetPropertyValue(obj, "IMMSExecuteIdleRecord", "RENVATECExecuteIdleEndTime", typeof(DateTime), RENVATECExecuteIdleEndTime);

            return changed;
        }

        #region Private Functions
        /// <summary>
        /// Initialization.
        /// </summary>
        private void Initialize()
        {
        }
        #endregion

    }
}
