using System;
using System.Linq;
using RENVATEC.Base;
using SPF.Client.Schema.Interface;
using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Model;

namespace RENVATEC.Data 
{
    public class RENVATECHost: RENVATECModel
    {
        /// <summary>
        /// Gets or sets the last updated date.
        /// </summary>
        /// <value>The last updated date.</value>
        public System.DateTime LastUpdatedDate { get; set; }

        /// <summary>
        /// Gets or sets the creation user.
        /// </summary>
        /// <value>The creation user.</value>
        public string CreationUser { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECHost"/> class.
        /// </summary>
        public RENVATECHost() : base()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECHost"/> class.
        /// </summary>
        /// <param name="UID">The machine UID.</param>
        public RENVATECHost(String UID) : base(UID)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RENVATECHost"/> class.
        /// </summary>
        /// <param name="obj">The SPF Client object.</param>
        public RENVATECHost(IObject obj)
            : base(obj)
        {

        }

        /// <summary>
        /// Copies from the specified obj.
        /// </summary>
        /// <param name="obj">The IObject interface object to copy from.</param>
        public override void CopyFrom(IObject obj)
        {
            // The server-side date is used, so the value does not depend on the client clock.
            this.LastUpdatedDate = obj.LastUpdatedDate.ServerDate;
            this.CreationUser = obj.CreationUser;
        }
    }
}
