/*
 * Base for data models that mirror SPF server objects. The IObject constructor copies identity
 * fields and then calls the virtual CopyFrom so a subclass reads its own interface properties;
 * CopyTo writes back and returns whether the object changed, and UpdateAfterSave refreshes
 * identity after a save. The protected GetPropertyValue and SetPropertyValue helpers do all typed
 * reading and change-detecting writing through property display strings, and the file helpers
 * follow SPFFileComposition relationships to attached files.
 */
using System;
using System.Text;
using SPF;
using SPF.Client;
using SPF.Client.DataInterface;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Relationship;
using SPF.Client.Schema.Type;

namespace RENVATEC.Data
{
    public class RENVATECModel
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string FilePath { get; set; }
        public string OBID { get; set; }
        public string DomainUID { get; set; }
        public DateTime CreationDate { get; set; }
        public string Description { get; set; }
        public string Note { get; set; }

        public RENVATECModel()
        {
        }

        public RENVATECModel(string strUID)
        {
            UID = strUID;
        }

        /// <summary>
        /// CopyFrom is virtual and called here, so a subclass override runs before that subclass's
        /// own constructor body and cannot rely on anything that body sets up.
        /// </summary>
        public RENVATECModel(IObject obj)
        {
            UID = obj.UID;
            Name = obj.Name;
            OBID = obj.OBID;
            DomainUID = obj.DomainUID;
            CreationDate = obj.CreationDate.ServerDate;
            Description = obj.Description;
            CopyFrom(obj);
        }

        public virtual void CopyFrom(IObject obj)
        {
        }

        public virtual bool CopyTo(IObject obj)
        {
            // Returns false when the name already matches so callers can tell whether a save is
            // needed; subclasses OR this result with their own property writes.
            if(string.Equals(obj.Name, Name))
            {
                return false;
            }

            obj.Name = Name;
            return true;
        }

        /// <summary>
        /// Copies only identity and name; CreationDate, Description, Note and FilePath are left as
        /// they are.
        /// </summary>
        public virtual void CopyProperties(RENVATECModel renvatecModel)
        {
            UID = renvatecModel.UID;
            Name = renvatecModel.Name;
            OBID = renvatecModel.OBID;
            DomainUID = renvatecModel.DomainUID;
        }

        public virtual void UpdateAfterSave(IObject obj)
        {
            UID = obj.UID;
            OBID = obj.OBID;
            DomainUID = obj.DomainUID;
            CreationDate = obj.CreationDate.ServerDate;
        }

        protected virtual string CreatePictureFileURL()
        {
            // The result ends in a slash after the pictures folder, built from the session's file
            // server host and site name, so overrides append a bare file name.
            var strURL = new StringBuilder();
            strURL.Append("http://");
            strURL.Append(SPFSessionVariables.FileServerHost);
            strURL.Append("/");
            strURL.Append("RENVATECViewDir");
            strURL.Append("/");
            strURL.Append(SPFSessionVariables.FileServerSiteName);
            strURL.Append("/");
            strURL.Append("pictures");
            strURL.Append("/");

            return strURL.ToString();
        }

        // Get property value from SPF Interface's properties
        protected object GetPropertyValue(IObject obj, string interfaceName, string propertyName, Type valueType)
        {
            // Get string value
            var value = GetPropertyValue(obj, interfaceName, propertyName);
            // Null means missing or empty, and each caller here treats null as keep the current
            // value; a present value is then converted by the requested type.
            if(string.IsNullOrEmpty(value))
            {
                return null;
            }

            if(valueType.IsEnum)
            {
                // IsDefined compares names exactly while Parse ignores case, so only a name in its
                // defined casing gets through; anything else returns null.
                if (Enum.IsDefined(valueType, value))
                {
                    return Enum.Parse(valueType, value, true);    
                }
                else
                {
                    return null;
                }
            }
            else if (valueType == typeof(int))
            {
                // Numbers are reparsed from the display string with en-US rules, so a present but
                // unparseable value comes back as 0 rather than null and overwrites the caller's
                // field.
                return ToInt(obj.Interfaces[interfaceName].Properties[propertyName].DisplayValue);
            }
            else if (valueType == typeof(double))
            {
                return ToDouble(obj.Interfaces[interfaceName].Properties[propertyName].DisplayValue);
            }
            else if (valueType == typeof(bool))
            {
                return obj.Interfaces[interfaceName].Properties[propertyName].ToBoolean();
            }
            else if (valueType == typeof(DateTime))
            {
                return obj.Interfaces[interfaceName].Properties[propertyName].ToDate().ServerDate;
            }
            else if (valueType == typeof(string))
            {
                return value;
            }
            return null;
        }

        private string GetPropertyValue(IObject obj, string interfaceName, string propertyName)
        {
            if (obj == null || obj.Interfaces[interfaceName, false] == null || obj.Interfaces[interfaceName, false].Properties[propertyName, false] == null)
            {
                return null;
            }

            return obj.Interfaces[interfaceName].Properties[propertyName].DisplayValue;
        }

        protected bool SetPropertyValue(IObject obj, string interfaceName, string propertyName, Type valueType, object fromValue)
        {
            string value = null;
            if (fromValue != null)
            {
                // Invariant culture keeps numbers in a fixed form, e.g. 1.5 is written as "1.5"
                // and not "1,5"; a null value stays null.
                value = Convert.ToString(fromValue, System.Globalization.CultureInfo.InvariantCulture);
            }
            if(valueType == typeof(DateTime))
            {
                value = ToSPFDateTimeString((DateTime)fromValue);
            }

            var originalValue = GetPropertyValue(obj, interfaceName, propertyName);
            // Unchanged values are not written and return false, which lets CopyTo report no
            // change when everything already matches.
            if (string.Equals(originalValue, value))
            {
                return false;
            }

            obj.Interfaces[interfaceName].Properties[propertyName].SetValue(value);
            return true;
        }

        // Convert datetime to SPF DateTime format
        private string ToSPFDateTimeString(DateTime dateTime)
        {
            // DateTime.MinValue is treated as no date and written as the server form of an empty
            // date.
            if (dateTime == DateTime.MinValue)
            {
                return SPFDate.CreateServer("").ToServerString();
            }
            else
            {
                return SPFDate.CreateServer(dateTime).ToServerString();
            }
        }

        // Get one file object which attached to this object(program/part etc..)
        protected IObject GetAttachedFileObject(IObject objRENVATECObj, ExpandRelationSource pExpandSource = default(ExpandRelationSource))
        {
            // Any exception while following the relationship gives null, the same result as
            // finding no file.
            try
            {
                // Get attached file objects
                var fileObjects = GetAttachedFileObjects(objRENVATECObj, pExpandSource);

                if (fileObjects == null)
                {
                    return null;
                }
                var enumerator = fileObjects.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    // Returns the first related object whose ISPFFile interface lookup yields an
                    // ISPFFile; enumeration order decides which one wins when there are several.
                    if (enumerator.Value.Interfaces["ISPFFile"] is ISPFFile)
                    {
                        return enumerator.Value;
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }
            return null;
        }

        // Get the view file URL of a file object
        protected string GetFileURL(IObject objFile, ExpandRelationSource pExpandSource = default(ExpandRelationSource))
        {
            try
            {
                // PrepareForView is called before URL is read; any exception, including one from a
                // null objFile, gives null.
                var objSPFFile = objFile.Interfaces["ISPFFile"] as ISPFFile;
                if (objSPFFile != null)
                {
                    // Get file url
                    objSPFFile.PrepareForView();
                    return objSPFFile.URL;
                }
            }
            catch (Exception)
            {
                return null;
            }
            return null;
        }

        /// <summary>
        /// Get Attached File objects from input file domain
        /// </summary>
        private IObjectDictionary GetAttachedFileObjects(IObject objRENVATECObj,
            ExpandRelationSource ptSource = default(ExpandRelationSource))
        {
            IObjectDictionary objsFile = null;
            // Only objects carrying ISPFFileComposition are followed; the files are the End1 side
            // of SPFFileComposition relationships where this object is End2, otherwise null.
            if (objRENVATECObj.Interfaces.Contains("ISPFFileComposition"))
            {
                objsFile = objRENVATECObj.GetEnd2Relationships().GetRels("SPFFileComposition", ptSource).GetEnd1s();
            }
            return objsFile;
        }

        /// <summary>
        /// Parse number string like "1e-3" to double in RENVATEC
        /// </summary>
        private double ToDouble(string str)
        {
            double dValue = 0;
            // NumberStyles.Any with en-US accepts exponents, signs and thousands separators, e.g.
            // "1e-3" gives 0.001 and "1,234.5" gives 1234.5; a failed parse leaves 0.
            double.TryParse(str, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CreateSpecificCulture("en-US"), out dValue);
            return dValue;
        }

        /// <summary>
        /// Parse number string like "1e-3" to int in RENVATEC
        /// </summary>
        private int ToInt(string str)
        {
            int val = 0;
            // A string that doesn't parse to a whole number in int range yields 0.
            int.TryParse(str, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CreateSpecificCulture("en-US"), out val);
            return val;
        }
    }
}
