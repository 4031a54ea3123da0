/*
 * Maps a sub-factory model's picture file name to and from the IMMSSubFactory interface of an SPF
 * object, and builds the URL from which its picture is shown. RENVATECFilePictureURL is recomputed
 * on each read through CreatePictureFileURL, which appends the file name to the base URL or falls
 * back to a default image path when no file is set.
 */
using RENVATEC.Data;
using SPF.Client;
using SPF.Client.Filter;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using System;
using System.Collections.Generic;

namespace RENVATEC.Data 
{
    public class RENVATECSubFactory : RENVATECModel
    {
        public string RENVATECSubFactoryPictureFile { get; set; }

        public bool RENVATECFilePictureChanged { get; set; }

        public string RENVATECFilePictureURL
        {
            get
            {
                return this.CreatePictureFileURL();
            }
        }

        /// <summary>
        /// Gets or sets the factory UID.
        /// </summary>
        /// <value>The factory UID.</value>
        public string ParentFactoryUID { get; set; }

        #region Constructors
        public RENVATECSubFactory() : base()
        {
            this.Initialize();
        }

        public RENVATECSubFactory(string UID)
            : base(UID)
        {
            this.Initialize();
        }

        public RENVATECSubFactory(IObject obj) : base(obj)
        {
            this.Initialize();
        }
        #endregion

        public override void CopyFrom(IObject obj)
        {
            object valUserProperty;
            // A missing value keeps the current picture file name instead of clearing it.
            valUserProperty = this.GetPropertyValue(obj, "IMMSSubFactory", "RENVATECSubFactoryPictureFile", typeof(string));
            if (valUserProperty != null)
            {
                this.RENVATECSubFactoryPictureFile = (String)valUserProperty;
            }
        }

        /// <summary>
        /// Updates the IObject interface object.
        /// </summary>
        /// <param name="obj">The IObject to update.</param>
        /// <returns>True if any property changed.</returns>
        public override bool CopyTo(IObject obj)
        { 
            bool changed = base.CopyTo(obj);

            // The non-short-circuit | always writes the picture file, even after the base reports
            // a change; true means at least one write changed something.
            changed = changed | this.SetPropertyValue(obj, "IMMSSubFactory", "RENVATECSubFactoryPictureFile", typeof(string), this.RENVATECSubFactoryPictureFile);

            return changed;
        }

        /// <summary>
        /// Assigns property values of the passed object to this object.
        /// </summary>
        /// <param name="renvatecModel">The object whose properties need to be assigned.</param>
        public override void CopyProperties(RENVATECModel renvatecModel) 
        {
            base.CopyProperties(renvatecModel);

            // When the source model is not a sub-factory, only the base properties are copied and
            // the picture file is kept.
            RENVATECSubFactory subFactory = renvatecModel as RENVATECSubFactory;

            if (subFactory == null) return;

            this.RENVATECSubFactoryPictureFile = subFactory.RENVATECSubFactoryPictureFile;
        }

        /// <summary>
        /// Gets the picture file URL. 
        /// </summary>
        /// <returns>The picture file URL.</returns>
        protected override string CreatePictureFileURL()
        {
            // The base URL is computed first and then discarded when no file name is set.
            // Otherwise the file name is appended directly, with no separator added here; for
            // example, logo.png yields the base URL followed by logo.png.
            string url = base.CreatePictureFileURL();

            if (string.IsNullOrEmpty(this.RENVATECSubFactoryPictureFile))
            {
                url = "Content/images/DefaultImages/DefaultFactory_Black.png";
            }
            else
            {
                url = url + this.RENVATECSubFactoryPictureFile;
            }

            return url;
        }

        public void SetRENVATECFactoryPictureFile(IObject obj)
        {
            // Writes only the picture file property, without the base properties that CopyTo
            // writes, and ignores the changed flag that SetPropertyValue returns.
            this.SetPropertyValue(obj, "IMMSSubFactory", "RENVATECSubFactoryPictureFile", typeof(string), this.RENVATECSubFactoryPictureFile);            
        }

        private void Initialize()
        {

        }
    }
}
