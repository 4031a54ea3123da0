using RENVATEC.Data;
using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using System;
using System.Linq;

namespace RENVATEC.Data 
{
    public class LanreFenApplication : RENVATECModel
    {
        /// <summary>
        /// Gets or sets the path to the exe.
        /// </summary>
        /// <value>The LanreFenApplication exe.</value>
        public string LanreFenApplicationExe { get; set; }

        /// <summary>
        /// Gets or sets the LanreFenApplication path.
        /// </summary>
        /// <value>The LanreFenApplication path.</value>
        public string LanreFenApplicationPath { get; set; }

        /// <summary>
        /// Gets or sets the LanreFenApplication URL.
        /// </summary>
        /// <value>The LanreFenApplication URL.</value>
        public string LanreFenApplicationURL { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="LanreFenApplication"/> class.
        /// </summary>
        public LanreFenApplication():base()
        {
            this.Initialize();
        }


        /// <summary>
        /// Initializes a new instance of the <see cref="LanreFenApplication"/> class.
        /// </summary>
        /// <param name="strUID">The UID as a string.</param>
        public LanreFenApplication(string strUID)
            : base(strUID)
        {
            this.Initialize();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LanreFenApplication"/> class.
        /// </summary>
        /// <param name="obj">The IObject interface.</param>
        public LanreFenApplication(IObject obj)
            : base(obj)
        {
            this.Initialize();
        }

        /// <summary>
        /// Copies from the specified obj.
        /// </summary>
        /// <param name="obj">The obj.</param>
        public override void CopyFrom(IObject obj)
        {
            object valUserProperty;

            // Each property is copied only when the store holds a value. A missing one keeps the
            // model's current value and does not clear it.
            valUserProperty = this.GetPropertyValue(obj, "ILanreFenApplication", "LanreFenApplicationExe", typeof(string));
            if (valUserProperty != null)
            {
                this.LanreFenApplicationExe = (String)valUserProperty;
            }

            valUserProperty = this.GetPropertyValue(obj, "ILanreFenApplication", "LanreFenApplicationPath", typeof(string));
            if (valUserProperty != null)
            {
                this.LanreFenApplicationPath = (String)valUserProperty;
            }

            valUserProperty = this.GetPropertyValue(obj, "ILanreFenApplication", "LanreFenApplicationURL", typeof(string));
            if (valUserProperty != null)
            {
                this.LanreFenApplicationURL = (String)valUserProperty;
            }
        }

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        private void Initialize()
        {
        }

    }
}
