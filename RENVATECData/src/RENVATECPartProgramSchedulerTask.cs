/*
 * Maps a scheduled program run between this model and a server object. The base constructor calls
 * CopyFrom, which reads the start date, occurrence count, frequency and unit from two interfaces
 * and keeps the current field value wherever the stored value is missing or empty. CopyTo lets the
 * base write the name first, then adds the three interfaces so later writes have a target. It then
 * writes fixed scheduler settings and combines the change flags of the editable values. The
 * millisecond interval sent to the server is computed from frequency and unit and is never read
 * back.
 */
using System;
using SPF.Client;
using SPF.Client.DataInterface;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Relationship;
using SPF.Client.Schema.Type;

namespace RENVATEC.Data
{
    /// <summary>
    /// Scheduled program run, mapped to the server's scheduler task and the
    /// IMMSPartProgramSchedulerTask interface.
    /// </summary>
    public class RENVATECPartProgramSchedulerTask : RENVATECModel
    {
        /// <summary>
        /// Stays DateTime.MinValue when the server gives no date, and SetPropertyValue then writes
        /// it as an empty server date.
        /// </summary>
        public DateTime RENVATECSchedulerStartDate { get; set; }
        public int RENVATECSchedulerFrequencyOccurrences { get; set; }
        /// <summary>
        /// CopyFrom sets this only to "NoEnd" or "EndTimes", and CopyTo tests only for "NoEnd", so
        /// any other value keeps the stored count.
        /// </summary>
        public string RENVATECSchedulerFrequencyOccurrencesUnit { get; set; }
        /// <summary>
        /// Number of units between runs; RENVATECSchedulerInterval multiplies it by the unit
        /// length.
        /// </summary>
        public int RENVATECSchedulerTaskFrequency { get; set; }
        public string RENVATECSchedulerTaskFrequencyUnit { get; set; }

        /// <summary>
        /// Interval in milliseconds: "Days" uses 86,400,000 per unit, any other unit is treated as
        /// hours, e.g. 3 hours gives 10,800,000. Above about 24 days the int range is exceeded, so
        /// the interval is capped at int.MaxValue.
        /// </summary>
        public int RENVATECSchedulerInterval
        {
            get
            {
                // One hour in milliseconds, 3,600,000.
                var TASK_SCHEDUL_HOURS = 60 * 60 * 1000;

                if(RENVATECSchedulerTaskFrequencyUnit == "Days")
                {
                    // The cast to long comes before the multiplication so the product cannot wrap;
                    // without it 30 days (2,592,000,000) would turn negative instead of being
                    // capped.
                    return (int)Math.Min((long)TASK_SCHEDUL_HOURS * 24 * RENVATECSchedulerTaskFrequency, int.MaxValue);
                }
                else
                {
                    return (int)Math.Min((long)TASK_SCHEDUL_HOURS * RENVATECSchedulerTaskFrequency, int.MaxValue);
                }
            }
        }

        public RENVATECPartProgramSchedulerTask()
        {
        }

        /// <summary>
        /// The base constructor copies the common fields and then runs CopyFrom.
        /// </summary>
        public RENVATECPartProgramSchedulerTask(IObject obj) : base(obj)
        {
        }

        public override void CopyFrom(IObject obj)
        {
            var propertyValue = GetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskStartDate", typeof(DateTime));
            if (propertyValue != null)
            {
                RENVATECSchedulerStartDate = (DateTime)propertyValue;
            }

            // This server property is the number of occurrences, not the interval between runs.
            propertyValue = GetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskFrequency", typeof(int));
            if (propertyValue != null)
            {
                RENVATECSchedulerFrequencyOccurrences = (int)propertyValue;
                // -1 from the server means no end; it is shown as "NoEnd" with a count of 1 so the
                // UI has a positive number.
                if (RENVATECSchedulerFrequencyOccurrences == -1)
                {
                    RENVATECSchedulerFrequencyOccurrencesUnit = "NoEnd";
                    RENVATECSchedulerFrequencyOccurrences = 1;
                }
                else
                    RENVATECSchedulerFrequencyOccurrencesUnit = "EndTimes";
            }

            // Text that does not parse as a number comes back as 0 rather than null, so it
            // overwrites the field with 0 instead of leaving it unchanged.
            propertyValue = GetPropertyValue(obj, "IMMSPartProgramSchedulerTask", "RENVATECSchedulerTaskFrequency", typeof(int));
            if (propertyValue != null)
            {
                RENVATECSchedulerTaskFrequency = (int)propertyValue;
            }

            propertyValue = GetPropertyValue(obj, "IMMSPartProgramSchedulerTask", "RENVATECSchedulerTaskFrequencyUnit", typeof(string));
            if (propertyValue != null)
            {
                RENVATECSchedulerTaskFrequencyUnit = (string)propertyValue;
            }
        }

        public override bool CopyTo(IObject obj)
        {
            // The base only compares and writes Name, so its flag covers the name alone.
            var originalModelValueChanged = base.CopyTo(obj);

            // Add interface ISPFSchedulerTask if it not contains
            if (!obj.Interfaces.Contains("ISPFSchedulerTask"))
            {
                obj.Interfaces.Add("ISPFSchedulerTask");
            }
            if (!obj.Interfaces.Contains("ISPFAdminItem"))
            {
                obj.Interfaces.Add("ISPFAdminItem");
            }
            if (!obj.Interfaces.Contains("IMMSPartProgramSchedulerTask"))
            {
                obj.Interfaces.Add("IMMSPartProgramSchedulerTask");
            }

            // Converts back to the server's -1 no-end marker; this changes the model's own field
            // as a side effect.
            if (RENVATECSchedulerFrequencyOccurrencesUnit == "NoEnd")
            {
                RENVATECSchedulerFrequencyOccurrences = -1;
            }
            // These fixed settings are written on every save and deliberately left out of the
            // changed flag.
            SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskContextQueryConfig", typeof(string), "");
            SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskContextCreateConfig", typeof(string), "");
            SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskStatus", typeof(string), "e1SchdReady");
            SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskLocked", typeof(bool), false);
            SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskEnabled", typeof(bool), true);
            SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskContextRoles", typeof(string), "RL_Super_User");
            SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskContextUser", typeof(string), "superuser");
            SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskContextIncludeHigherConfig", typeof(bool), true);
            SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskSubmitter", typeof(string), "Super User");

            // The non-short-circuit | makes every SetPropertyValue call run; with || the first
            // change found would skip writing the remaining properties.
            return originalModelValueChanged |
                   SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskStartDate", typeof(DateTime), RENVATECSchedulerStartDate) |
                   SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskFrequency", typeof(int), RENVATECSchedulerFrequencyOccurrences) |
                   SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskInterval", typeof(int), RENVATECSchedulerInterval) |
                   SetPropertyValue(obj, "IMMSPartProgramSchedulerTask", "RENVATECSchedulerTaskFrequency", typeof(int), RENVATECSchedulerTaskFrequency) |
                   SetPropertyValue(obj, "IMMSPartProgramSchedulerTask", "RENVATECSchedulerTaskFrequencyUnit", typeof(string), RENVATECSchedulerTaskFrequencyUnit);
        }
    }

}
