/*
 * Describes a file attached to a program and maps it to the ISPFFile interface of an SPF object.
 * CopyFrom reads the local directory into DownLoadPath, the local file name into FileName, and the
 * creation user from the object. CopyTo adds ISPFFile to the object if it is missing and then
 * writes the directory and file name back. FilePathOnRENVATECServer and IsNew are not mapped.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    public class RENVATECFile : RENVATECModel
    {
        public string FileName { get; set; }
        public string DownLoadPath { get; set; }
        public string FilePathOnRENVATECServer { get; set; }
        public string CreationUser { get; set; }
        public bool IsNew { get; set; }

        public string RENVATECProgramUID { get; set; }
        public virtual RENVATECProgram RENVATECProgram { get; set; }
        public RENVATECFile()
            : base()
        {
        }

        public RENVATECFile(string UID)
            : base(UID)
        {
        }

        public RENVATECFile(IObject obj)
            : base(obj)
        {
        }

        public override void CopyFrom(IObject obj)
        {
            var val = GetPropertyValue(obj, "ISPFFile", "SPFLocalDirectory", typeof(string));
            if (val != null)
                DownLoadPath = (string)val;

            val = GetPropertyValue(obj, "ISPFFile", "SPFLocalFileName", typeof(string));
            if (val != null)
                FileName = (string)val;
            // Copied without a null check, unlike the two values above, so whatever the object
            // holds replaces the current value.
            CreationUser = obj.CreationUser;
        }

        public override bool CopyTo(IObject obj)
        {
            bool system = base.CopyTo(obj);

            // Makes sure the object carries ISPFFile before its properties are written. Adding the
            // interface does not set the returned flag.
            if (!obj.Interfaces.Contains("ISPFFile"))
                obj.Interfaces.Add("ISPFFile");

            system |= SetPropertyValue(obj, "ISPFFile", "SPFLocalDirectory", typeof(string), DownLoadPath);
            system |= SetPropertyValue(obj, "ISPFFile", "SPFLocalFileName", typeof(string), FileName);

            return system;
        }
    }
}
