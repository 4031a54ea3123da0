using RENVATEC.Base;
using SPF.Client.Schema.Interface;
using System;
using System.Collections.Generic;
using System.Linq;
using SPF.Client.Schema.Model;
using SPF.Client.Schema.Collection;

namespace RENVATEC.Data 
{
    /// <summary>
    /// Scheduler machine calibration task.
    /// </summary>
    public class RENVATECMachineCalibrationTask : RENVATECModel
    {
        /// <summary>
        /// Gets or sets the start date of the scheduler.
        /// </summary>
        /// <value>The start date of the scheduler.</value>
        public DateTime RENVATECSchedulerStartDate { get; set; }

        /// <summary>
        /// Gets or sets the occurrences of the frequency.
        /// </summary>
        /// <value>The occurrences of the frequency.</value>
        public int RENVATECSchedulerFrequencyOccurrences { get; set; }

        /// <summary>
        /// Gets or sets the unit of the occurrences of the frequency.
        /// </summary>
        /// <value>The unit of the occurrences.</value>
        public string RENVATECSchedulerFrequencyOccurrencesUnit { get; set; }


        /// <summary>
        /// Gets or sets the task frequency.
        /// </summary>
        /// <value>The task frequency.</value>
        public int RENVATECSchedulerTaskFrequency { get; set; }

        /// <summary>
        /// Gets or sets the starting task frequency unit.
        /// </summary>
        /// <value>The starting task frequency unit.</value>
        public string RENVATECSchedulerTaskFrequencyUnit { get; set; }

        /// <summary>
        /// Gets the scheduler interval in milliseconds.
        /// </summary>
        /// <value>The scheduler interval in milliseconds.</value>
        public int RENVATECSchedulerInterval
        {
            get
            {
                // Despite its name, this value is the number of milliseconds in one hour,
                // 3,600,000. For "Days" it is multiplied by 24, so 2 days gives 172,800,000.
                // "Weeks" is seven days, "Months" and "Years" are measured from the start date, and
                // any other unit is counted in hours. Values beyond int range are capped at int.MaxValue.
                double msPerDay = 1000 * 60 * 60;


                if (this.RENVATECSchedulerTaskFrequencyUnit == "Days")
                {
                    return (int)Math.Min(msPerDay * 24 * (double)this.RENVATECSchedulerTaskFrequency, int.MaxValue);
                }
                else if (this.RENVATECSchedulerTaskFrequencyUnit == "Weeks")
                {
                    return (int)Math.Min(msPerDay * 24 * 7 * (double)this.RENVATECSchedulerTaskFrequency, int.MaxValue);
                }
                else if (this.RENVATECSchedulerTaskFrequencyUnit == "Months")
                {
                    return (int)Math.Min((this.RENVATECSchedulerStartDate.AddMonths(this.RENVATECSchedulerTaskFrequency) - this.RENVATECSchedulerStartDate).TotalMilliseconds, int.MaxValue);
                }
                else if (this.RENVATECSchedulerTaskFrequencyUnit == "Years")
                {
                    return (int)Math.Min((this.RENVATECSchedulerStartDate.AddYears(this.RENVATECSchedulerTaskFrequency) - this.RENVATECSchedulerStartDate).TotalMilliseconds, int.MaxValue);
                }
                else
                {
                    return (int)Math.Min(msPerDay * (double)this.RENVATECSchedulerTaskFrequency, int.MaxValue);
                }
            }
        }

        /// <summary>
        /// Gets the single letter current interval unit
        /// that coverts the letter code of unit to a letter output.
        /// </summary>
        /// <value>The single letter current interval unit.</value>
        public string RENVATECSchedulerIntervalUnit
        {
            get
            {
                // An empty unit counts as days, which matches the fallback used in CopyFrom.
                if (string.IsNullOrEmpty(this.RENVATECSchedulerTaskFrequencyUnit))
                {
                    return "d";
                }

                // Takes the first letter in lower case, for example "Weeks" becomes "w". This is
                // the code that CopyFrom reads back, so the unit names must keep distinct first
                // letters.
                return this.RENVATECSchedulerTaskFrequencyUnit.Substring(0, 1).ToLower();
            }
        }

        /// <summary>
        /// Gets or sets the user.
        /// </summary>
        /// <value>The user who created the machine calibration task.</value>
        public virtual RENVATECUser RenvatecUser { get; set; }

        /// <summary>
        /// Gets or sets the machine UID.
        /// </summary>
        /// <value>The machine UID.</value>
        public string RENVATECMachineUID { get; set; }

        /// <summary>
        /// Gets or sets the user UID.
        /// </summary>
        /// <value>The user UID.</value>
        public string RENVATECUserUID { get; set; }

        /// <summary>
        /// Gets or sets the user's role.
        /// </summary>
        /// <value>The user's role.</value>
        public string RENVATECRoleUID { get; set; }

        /// <summary>
        /// Gets or sets the workflow template UID.
        /// </summary>
        /// <value>The workflow template UID.</value>
        public string WorkflowTemplateUID { get; set; }

        /// <summary>
        /// Gets or sets the workflow templates.
        /// </summary>
        /// <value>The workflow templates.</value>
        public virtual IList<RENVATECWorkflow> WorkflowTemplates { get; set; }

        /// <summary>
        /// Gets or sets the users.
        /// </summary>
        /// <value>The users.</value>
        public virtual IList<RENVATECUser> Users { get; set; }

        /// <summary>
        /// Gets or sets the user roles.
        /// </summary>
        /// <value>The user roles.</value>
        public virtual IList<RENVATECRole> UserRoles { get; set; }

        /// <summary>
        /// Gets or sets the RENVATECWorkflow add to scheduler.
        /// </summary>
        public virtual RENVATECWorkflow RenvatecWorkflow { get; set; }

        /// <summary>
        /// Gets or sets the machine config UID.
        /// </summary>
        /// <value>The machine config UID.</value>
        public string MachineConfig { get; set; }

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECMachineCalibrationTask"/> class.
        /// </summary>
        public RENVATECMachineCalibrationTask()
        {
        }
        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECMachineCalibrationTask"/> class.
        /// </summary>
        /// <param name="obj">The IObject interface.</param>
        public RENVATECMachineCalibrationTask(IObject obj)
            : base(obj)
        {
        }
        #endregion

        /// <summary>
        /// Copies from the specified obj.
        /// </summary>
        /// <param name="obj">The IObject interface object to copy from.</param>
        public override void CopyFrom(IObject obj)
        {
            object valueUserProperty;

            valueUserProperty = this.GetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskStartDate", typeof(System.DateTime));
            if (valueUserProperty != null)
            {
                this.RENVATECSchedulerStartDate = (DateTime)valueUserProperty;
            }

            valueUserProperty = this.GetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskFrequency", typeof(int));
            if (valueUserProperty != null)
            {
                this.RENVATECSchedulerFrequencyOccurrences = (int)valueUserProperty;

                // A frequency of -1 means the task repeats with no end. Any other value is a fixed
                // number of runs.
                if (this.RENVATECSchedulerFrequencyOccurrences == -1)
                {
                    this.RENVATECSchedulerFrequencyOccurrencesUnit = "NoEnd";
                    this.RENVATECSchedulerFrequencyOccurrences = -1;
                }
                else
                {
                    this.RENVATECSchedulerFrequencyOccurrencesUnit = "EndTimes";
                }
            }

            //RENVATECCalibrationDayInterval
            valueUserProperty = this.GetPropertyValue(obj, "IMMSMachineCalibrationTask", "RENVATECCalibrationDayInterval", typeof(System.Int32));
            if (valueUserProperty != null)
            {
                this.RENVATECSchedulerTaskFrequency = (int)valueUserProperty;
            }

            //RENVATECCalibrationIntervalUnit
            valueUserProperty = this.GetPropertyValue(obj, "IMMSMachineCalibrationTask", "RENVATECCalibrationIntervalUnit", typeof(string));
            if (valueUserProperty != null)
            {
                // Letter codes map back to full unit names. An unknown code falls back to "Days".
                switch (valueUserProperty.ToString())
                {
                    case "y":
                        this.RENVATECSchedulerTaskFrequencyUnit = "Years";
                        break;
                    case "m":
                        this.RENVATECSchedulerTaskFrequencyUnit = "Months";
                        break;
                    case "w":
                        this.RENVATECSchedulerTaskFrequencyUnit = "Weeks";
                        break;
                    case "d":
                        this.RENVATECSchedulerTaskFrequencyUnit = "Days";
                        break;
                    default:
                        this.RENVATECSchedulerTaskFrequencyUnit = "Days";
                        break;
                }
            }
        }

        /// <summary>
        /// Copies properties of this model to another IObject interface.
        /// </summary>
        /// <param name="obj">The IObject interface copy object.</param>
        /// <returns>True for success. False otherwise.</returns>
        public override bool CopyTo(IObject obj)
        {
            bool isChanged = base.CopyTo(obj);

            // Verify if the interface "ISPFSchedulerTask" has been added.
            if (!obj.Interfaces.Contains("ISPFSchedulerTask"))
            {
                obj.Interfaces.Add("ISPFSchedulerTask");
            }

            // Verify if the interface "ISPFAdminItem" exists, else add it.
            // The UID should already be set and unalterable.
            if (!obj.Interfaces.Contains("ISPFAdminItem"))
            {
                obj.Interfaces.Add("ISPFAdminItem");
            }

            // Verify if the interface "IMMSMachineCalibrationTask" has been added.
            if (!obj.Interfaces.Contains("IMMSMachineCalibrationTask"))
            {
                obj.Interfaces.Add("IMMSMachineCalibrationTask");
            }

            // A no-end task always stores -1, whatever count the model currently holds.
            if (this.RENVATECSchedulerFrequencyOccurrencesUnit == "NoEnd")
            {
                this.RENVATECSchedulerFrequencyOccurrences = -1;
            }

            // The same configuration is used for both querying and creating, so the task runs
            // within the machine's configuration.
            this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskContextQueryConfig", typeof(string), this.MachineConfig);
            this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskContextCreateConfig", typeof(string), this.MachineConfig);

            // Each new or updated task is written as ready, unlocked and enabled, runs under the
            // given role, and has the current session user as context user and submitter.
            this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskStatus", typeof(string), "e1SchdReady");
            this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskLocked", typeof(bool), false);
            this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskEnabled", typeof(bool), true);
            this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskContextRoles", typeof(string), "RL_Super_User");
            this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskContextUser", typeof(string), obj.SPFSession.User.SPFLoginName);
            this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskContextIncludeHigherConfig", typeof(bool), false);
            this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskSubmitter", typeof(string), obj.SPFSession.User.SPFLoginName);

            // The non-short-circuit | makes every setter run, while the result still reports
            // whether any of them changed a value. The interval is always written as 0.
            return (isChanged |
                    this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskStartDate", typeof(System.DateTime), this.RENVATECSchedulerStartDate) |
                    this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskFrequency", typeof(int), this.RENVATECSchedulerFrequencyOccurrences) |
                    this.SetPropertyValue(obj, "IMMSMachineCalibrationTask", "RENVATECCalibrationDayInterval", typeof(int), this.RENVATECSchedulerTaskFrequency) |
                    this.SetPropertyValue(obj, "IMMSMachineCalibrationTask", "RENVATECCalibrationIntervalUnit", typeof(string), this.RENVATECSchedulerIntervalUnit) |
                    this.SetPropertyValue(obj, "ISPFSchedulerTask", "SPFSchTskInterval", typeof(int), 0)
                    );
        }
    }
}
