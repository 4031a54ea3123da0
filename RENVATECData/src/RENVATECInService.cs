/*
 * Records an in-service period for a machine, made up of content text with start and end times.
 * Those three values are mapped to and from the IMMSInService interface of an SPF object. CopyFrom
 * keeps the current value when a property comes back null, while CopyTo runs every write and ORs
 * the results with the base result. The machine and login-kind record links are not mapped here.
 */
using System;
using System.Collections.Generic;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    public class RENVATECInService : RENVATECModel
    {
        public string RENVATECInServiceContent { get; set; }

        public DateTime RENVATECInServiceStartTime { get; set; }

        public DateTime RENVATECInServiceEndTime { get; set; }

        public virtual RENVATECMachine RENVATECMachine { get; set; }

        public virtual RENVATECLoginKindRecord RENVATECLoginKindRecord { get; set; }
        public RENVATECInService()
            : base()
        { }

        public RENVATECInService(IObject obj)
            : base(obj)
        { }

        /// <summary>
        /// A null lookup leaves the matching property unchanged, so an unset time stays at its
        /// current value.
        /// </summary>
        public override void CopyFrom(IObject obj)
        {
            var val = GetPropertyValue(obj, "IMMSInService", "RENVATECInServiceContent", typeof(string));
            if (val != null)
                RENVATECInServiceContent = (string)val;

            val = GetPropertyValue(obj, "IMMSInService", "RENVATECInServiceStartTime", typeof(DateTime));
            if (val != null)
                RENVATECInServiceStartTime = (DateTime)val;

            val = GetPropertyValue(obj, "IMMSInService", "RENVATECInServiceEndTime", typeof(DateTime));
            if (val != null)
                RENVATECInServiceEndTime = (DateTime)val;
        }

        public override bool CopyTo(IObject obj)
        {
            // |= rather than || makes all three writes run. The result is true if the base copy or
            // any write returned true.
            bool val = base.CopyTo(obj);

            val |= SetPropertyValue(obj, "IMMSInService", "RENVATECInServiceContent", typeof(string), RENVATECInServiceContent);
            val |= SetPropertyValue(obj, "IMMSInService", "RENVATECInServiceStartTime", typeof(DateTime), RENVATECInServiceStartTime);
            val |= SetPropertyValue(obj, "IMMSInService", "RENVATECInServiceEndTime", typeof(DateTime), RENVATECInServiceEndTime);

            return val;
        }
    }
}
