/*
 * Maps two password-policy settings, a change-at-next-login flag and the days between changes, to
 * the IMMSOptions interface of a server object; reading and writing go through the base class
 * helpers.
 */
using System;

namespace RENVATEC.Data
{
    public class RENVATECOptions : RENVATECModel
    {
        public bool RENVATECOptionsPasswordChangeNextLogin { get; set; }
        public int RENVATECOptionsDaysBetweenPasswordChange { get; set; }

        public RENVATECOptions()
        {
        }

        public RENVATECOptions(SPF.Client.Schema.Interface.IObject obj) : base(obj)
        {
        }

        public override void CopyFrom(SPF.Client.Schema.Interface.IObject obj)
        {
            // A missing value keeps the current field; an unparseable day count reads as 0.
            var propertyValue = GetPropertyValue(obj, "IMMSOptions", "RENVATECOptionsPasswordChangeNextLogin", typeof(bool));
            if (propertyValue != null)
            {
                RENVATECOptionsPasswordChangeNextLogin = (bool)propertyValue;
            }

            propertyValue = GetPropertyValue(obj, "IMMSOptions", "RENVATECOptionsDaysBetweenPasswordChange", typeof(int));
            if (propertyValue != null)
            {
                RENVATECOptionsDaysBetweenPasswordChange = (int)propertyValue;
            }
        }

        public override bool CopyTo(SPF.Client.Schema.Interface.IObject obj)
        {
            var originalModelValueChanged = base.CopyTo(obj);

            // Add interface IMMSOptions if it not contains
            if (!obj.Interfaces.Contains("IMMSOptions"))
            {
                // The interface is added before the writes so the property lookups inside
                // SetPropertyValue can find it.
                obj.Interfaces.Add("IMMSOptions");
            }

            // Uses | so both writes always run; true if the name or either setting changed.
            return originalModelValueChanged | SetPropertyValue(obj, "IMMSOptions", "RENVATECOptionsPasswordChangeNextLogin", typeof(bool), RENVATECOptionsPasswordChangeNextLogin) |
                   SetPropertyValue(obj, "IMMSOptions", "RENVATECOptionsDaysBetweenPasswordChange", typeof(int), RENVATECOptionsDaysBetweenPasswordChange);
        }
    }
}
