/*
 * Holds a notification's title and content and maps them, together with the creation date, to and
 * from an SPF object. Title and content use the IMMSInfoNotify interface name, while the date uses
 * IObject. RENVATECInfoNotifyUserPicUrl is not mapped.
 */
using System;
using System.Collections.Generic;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    public class RENVATECInfoNotify : RENVATECModel
    {
        public string RENVATECInfoNotifyUserPicUrl { get; set; }

        public string RENVATECInfoNotifyInfoTitle { get; set; }

        public string RENVATECInfoNotifyInfoContent { get; set; }

        public RENVATECInfoNotify()
            : base()
        { }

        public RENVATECInfoNotify(IObject obj)
            : base(obj)
        { }

        public override void CopyFrom(IObject obj)
        {
            var val = GetPropertyValue(obj, "IMMSInfoNotify", "RENVATECInfoNotifyInfoTitle", typeof(string));
            if (val != null)
                RENVATECInfoNotifyInfoTitle = (string)val;

            val = GetPropertyValue(obj, "IMMSInfoNotify", "RENVATECInfoNotifyInfoContent", typeof(string));
            if (val != null)
                RENVATECInfoNotifyInfoContent = (string)val;

            // A null lookup leaves the inherited CreationDate as it was; otherwise the object's
            // creation date replaces it.
            val = GetPropertyValue(obj, "IObject", "CreationDate", typeof(DateTime));
            if (val != null)
                CreationDate = (DateTime)val;
        }

        public override bool CopyTo(IObject obj)
        {
            // Every write runs because of |=; the result is true if the base copy or any of the
            // three writes returned true.
            bool val = base.CopyTo(obj);

            val |= SetPropertyValue(obj, "IMMSInfoNotify", "RENVATECInfoNotifyInfoTitle", typeof(string), RENVATECInfoNotifyInfoTitle);
            val |= SetPropertyValue(obj, "IMMSInfoNotify", "RENVATECInfoNotifyInfoContent", typeof(string), RENVATECInfoNotifyInfoContent);
            // Writes CreationDate back through the same IObject name that CopyFrom reads it from.
            val |= SetPropertyValue(obj, "IObject", "CreationDate", typeof(DateTime), CreationDate);

            return val;
        }
    }
}
