namespace RENVATEC.Data
{
    using SPF.Client.Schema.Interface;

    /// <summary>
    /// RENVATEC Prob class.
    /// </summary>
    public class RENVATECProb : RENVATECModel
    {       
        /// <summary>
        /// Gets or sets RENVATECProbeID.
        /// </summary>
        public string RENVATECProbeID { get; set; }

        /// <summary>
        /// Gets or sets RENVATECProbeRemark.
        /// </summary>
        public string RENVATECProbeRemark { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether RENVATECIsDeleted.
        /// </summary>
        public bool RENVATECIsDeleted { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECProb" /> class.
        /// </summary>
        public RENVATECProb()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECProb" /> class.
        /// </summary>
        /// <param name="obj"> An SPCore Object associated with this RENVATEC Prob. </param>
        public RENVATECProb(SPF.Client.Schema.Interface.IObject obj)
            : base(obj)
        {
        }

        /// <summary>
        /// Copy the object values.
        /// </summary>
        /// <param name="obj">The object with data to copy.</param>
        public override void CopyFrom(IObject obj)
        {
            // Only the probe ID and remark are read; RENVATECIsDeleted is not loaded from or written to
            // the object here.
            object val;
            val = this.GetPropertyValue(obj, "IMMSProb", "RENVATECProbeID", typeof(string));
            if (val != null)
            {
                this.RENVATECProbeID = (string)val;
            }

            val = this.GetPropertyValue(obj, "IMMSProb", "RENVATECProbeRemark", typeof(string));
            if (val != null)
            {
                this.RENVATECProbeRemark = (string)val;
            }
        }

        /// <summary>
        /// Copy the base values.
        /// </summary>
        /// <param name="obj">The object to copy to.</param>
        /// <returns>Return true if the object is updated.</returns>
        public override bool CopyTo(IObject obj)
        {
            var ret = base.CopyTo(obj);

            // The | operator keeps both writes running regardless of the first result.
            return
            ret |
             this.SetPropertyValue(obj, "IMMSProb", "RENVATECProbeID", typeof(string), this.RENVATECProbeID) |
             this.SetPropertyValue(obj, "IMMSProb", "RENVATECProbeRemark", typeof(string), this.RENVATECProbeRemark);
        }
    }
}
