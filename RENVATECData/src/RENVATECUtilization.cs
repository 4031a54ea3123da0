namespace RENVATEC.Data
{
    using SPF.Client.Schema.Interface;

    /// <summary>
    /// Class to hold RENVATEC Utilization information.
    /// </summary>
    public class RENVATECUtilization : RENVATECModel
    {
        /// <summary>
        /// Gets or sets total login time for machines.
        /// </summary>
        public double TotalLoginTime { get; set; }

        /// <summary>
        /// Gets or sets the time when machine executed/exception/executeException/Idle.
        /// </summary>
        public double TotalExecutionTime { get; set; }

        /// <summary>
        /// Gets or sets the time when machine exception/executeException.
        /// </summary>
        public double TotalExceptionTime { get; set; }

        /// <summary>
        /// Gets or sets the time when machine executeException.
        /// </summary>
        public double TotalExecuteExceptionTime { get; set; }

        /// <summary>
        /// Gets or sets the time when machine execute idle.
        /// </summary>
        public double TotalExecuteIdleTime { get; set; }

        /// <summary>
        /// Gets or sets total using time (TotalLoginTime - TotalIdleTime) for machines.
        /// </summary>
        public double TotalUsingTime { get; set; }

        /// <summary>
        /// Gets or sets TotalUtilizationDateID.
        /// </summary>
        public string RENVATECUtilizationDateID { get; set; }

        /// <summary>
        /// Gets or sets total idle time for machines.
        /// </summary>
        public double TotalIdleTime { get; set; }

        /// <summary>
        /// Gets or sets total service time for machines.
        /// </summary>
        public double TotalServiceTime { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECUtilization" /> class.
        /// </summary>
        public RENVATECUtilization()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECUtilization" /> class.
        /// </summary>
        /// <param name="obj"> An SPCore Object associated with this RENVATEC Machine Utilization. </param>
        public RENVATECUtilization(IObject obj)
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

            val = this.GetPropertyValue(obj, "IMMSUtilization", "TotalLoginTime", typeof(double));
            if (val != null)
            {
                this.TotalLoginTime = (double)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUtilization", "TotalExecutionTime", typeof(double));
            if (val != null)
            {
                this.TotalExecutionTime = (double)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUtilization", "TotalExceptionTime", typeof(double));
            if (val != null)
            {
                this.TotalExceptionTime = (double)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUtilization", "TotalExecuteExceptionTime", typeof(double));
            if (val != null)
            {
                this.TotalExecuteExceptionTime = (double)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUtilization", "TotalExecuteIdleTime", typeof(double));
            if (val != null)
            {
                this.TotalExecuteIdleTime = (double)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUtilization", "TotalUsingTime", typeof(double));
            if (val != null)
            {
                this.TotalUsingTime = (double)val;
            }

            val = this.GetPropertyValue(obj, "IMMSUtilization", "RENVATECUtilizationDateID", typeof(string));
            if (val != null)
            {
                this.RENVATECUtilizationDateID = (string)val;
            }

            // Do validation to make sure ExecutionTime is valid.
            if (this.TotalExecutionTime > this.TotalLoginTime - this.TotalExceptionTime)
            {
                // Execution time is capped at login time minus exception time; with login 10 and
                // exception 4, a stored 8 becomes 6. If exception exceeds login the cap goes
                // negative.
                this.TotalExecutionTime = this.TotalLoginTime - this.TotalExceptionTime;
            }
        }
    }
}
