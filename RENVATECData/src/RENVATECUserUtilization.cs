namespace RENVATEC.Data
{
    using SPF.Client.Schema.Interface;

    /// <summary>
    /// RENVATEC User Utilization class.
    /// </summary>
    public class RENVATECUserUtilization : RENVATECModel
    {
        /// <summary>
        /// Gets or sets User Login Time.
        /// </summary>
        public double TotalUserLoginTime { get; set; }

        /// <summary>
        /// Gets or sets the time when machine executed or exception.
        /// </summary>
        public double TotalUserExecuteTime { get; set; }

        /// <summary>
        /// Gets or sets total using time of the user.
        /// </summary>
        public double TotalUserUsingTime { get; set; }

        /// <summary>
        /// Gets or sets User TotalUserUtilizationDateID.
        /// </summary>
        public string RENVATECUserUtilizationDateID { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECUserUtilization" /> class.
        /// </summary>
        public RENVATECUserUtilization()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECUserUtilization" /> class.
        /// </summary>
        /// <param name="obj"> An SPCore Object associated with this RENVATEC User Utilization. </param>
        public RENVATECUserUtilization(IObject obj)
            : base(obj)
        {
        }

        /// <summary>
        /// Copy the properties from the object.
        /// </summary>
        /// <param name="obj">The object to copy the properties from.</param>
        public override void CopyFrom(IObject obj)
        {
            object val;

            val = this.GetPropertyValue(obj, "IMMSUserUtilization", "TotalUserLoginTime", typeof(double));
            if (val != null)
            {
                this.TotalUserLoginTime = (double)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUserUtilization", "TotalUserExecuteTime", typeof(double));
            if (val != null)
            {
                this.TotalUserExecuteTime = (double)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUserUtilization", "TotalUserUsingTime", typeof(double));
            if (val != null)
            {
                this.TotalUserUsingTime = (double)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUserUtilization", "RENVATECUserUtilizationDateID", typeof(string));
            if (val != null)
            {
                this.RENVATECUserUtilizationDateID = (string)val;
            }

            // Do validation to make sure ExecutionTime is valid.
            if (this.TotalUserExecuteTime > this.TotalUserLoginTime)
            {
                // Execute time is capped at login time, so a stored execute total of 5 with login
                // 3 reads back as 3.
                this.TotalUserExecuteTime = this.TotalUserLoginTime;
            }
        }
    }
}
