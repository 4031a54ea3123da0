namespace RENVATEC.Data
{
    /// <summary>
    /// RENVATEC User Factory Rel.
    /// </summary>
    public class RENVATECUserFactoryRel : RENVATECModel
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECUserFactoryRel" /> class.
        /// </summary>
        public RENVATECUserFactoryRel()
        {             
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECUserFactoryRel" /> class.
        /// </summary>
        /// <param name="user">RENVATEC User.</param>
        /// <param name="factory">RENVATEC Factory.</param>
        public RENVATECUserFactoryRel(RENVATECUser user, RENVATECFactory factory)
        {
            // The relation UID is the user UID and factory UID joined with no separator, so the
            // same pair always gives the same UID; both arguments must be non-null.
            UID = user.UID + factory.UID;
            this.RENVATECUserUID = user.UID;
            this.RENVATECFactoryUID = factory.UID;
            this.User = user;
            this.Factory = factory;
        }

        /// <summary>
        /// Gets or sets RENVATECUserUID.
        /// </summary>
        public string RENVATECUserUID { get; set; }

        /// <summary>
        /// Gets or sets User.
        /// </summary>
        public virtual RENVATECUser User { get; set; }

        /// <summary>
        /// Gets or sets RENVATECFactoryUID.
        /// </summary>
        public string RENVATECFactoryUID { get; set; }

        /// <summary>
        /// Gets or sets Factory.
        /// </summary>
        public virtual RENVATECFactory Factory { get; set; }
    }
}
