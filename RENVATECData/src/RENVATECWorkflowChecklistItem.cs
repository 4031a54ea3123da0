/*
 * Holds one checklist item of a workflow step: its value, comments, assignee, upload settings and
 * a required flag. CopyFrom reads the value and comments from the ISPFObjectWorkflowStepChkLstItem
 * interface and the allowed upload extensions from ISPFWorkflowStepChkLstItem. CopyTo writes back
 * only the value and comments. Neither method sets ItemAllocatedTo, IsRequiredToComplete or
 * FileMimeTypes.
 */
using System;

using SPF.Client;
using SPF.Client.Schema;
using SPF.Client.Schema.Basic;
using SPF.Client.Schema.Schema.NST;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    public class RENVATECWorkflowChecklistItem : RENVATECModel
    {
        #region Encapsulation
        public string ItemValue
        {
            get;
            set;
        }
        public string ItemComments
        {
            get;
            set;
        }
        public string ItemAllocatedTo
        {
            get;
            set;
        }
        public string FileUploadExtension
        {
            get;
            set;
        }
        public string FileOriginalFullName
        {
            get;
            set;
        }
        public bool IsRequiredToComplete 
        { 
            get; 
            set; 
        }
        public string FileMimeTypes
        {
            get;
            set;
        }
        #endregion

        #region Constructors
        public RENVATECWorkflowChecklistItem()
            : base()
        {
            this.Initialize();
        }

        public RENVATECWorkflowChecklistItem(string strUID)
            : base(strUID)
        {
            this.Initialize();
        }

        public RENVATECWorkflowChecklistItem(IObject obj)
            : base(obj)
        {
            this.Initialize();
        }
        #endregion

        /// <summary>
        /// Copy data from IObject to this instance
        /// </summary>
        /// <param name="obj">IObject object</param>
        public override void CopyFrom(IObject obj)
        {
            Object o;

            o = GetPropertyValue(obj, "ISPFObjectWorkflowStepChkLstItem", "SPFWFSCHKValue", typeof(string));
            if (o != null)
            {
                ItemValue = (string)o;
            }

            o = GetPropertyValue(obj, "ISPFObjectWorkflowStepChkLstItem", "SPFWFSCHKComments", typeof(string));
            if (o != null)
            {
                ItemComments = (string)o;
            }

            // A null result leaves FileUploadExtension unchanged, as with the two reads above.
            o = GetPropertyValue(obj, "ISPFWorkflowStepChkLstItem", "MMSWFChkLstItemFileUploadExts", typeof(string));
            if (o != null)
            {
                FileUploadExtension = (string)o;
            }
            // This runs after the reads, so it mirrors the final ItemValue, which is still the
            // previous value when that read returned null. The item value therefore doubles as the
            // original file name.
            FileOriginalFullName = ItemValue;
        }

        /// <summary>
        /// Copy data from this instance to IObject
        /// </summary>
        /// <param name="obj">IObject object</param>
        /// <returns>Return true if has changes, otherwise, it returns false.</returns>
        public override bool CopyTo(IObject obj)
        {
            bool changed;

            changed = base.CopyTo(obj);

            // Every SetPropertyValue call runs because |= does not short-circuit. The result is
            // true if the base or either write reported a change.
            changed |= SetPropertyValue(obj, "ISPFObjectWorkflowStepChkLstItem", "SPFWFSCHKValue", typeof(string), ItemValue);
            changed |= SetPropertyValue(obj, "ISPFObjectWorkflowStepChkLstItem", "SPFWFSCHKComments", typeof(string), ItemComments);

            return changed;
        }

        #region Private Functions
        private void Initialize()
        {
        } 
        #endregion
    }
}
