/*
 * Holds one login-kind period for a machine: start and end times, work type and a source string.
 * It also has navigation links to the machine, the user, the linked-in session and the execute,
 * exception and using records of the period. CopyFrom and CopyTo move only the four scalar fields
 * to and from an IObject through the IMMSLoginKindRecord interface; the links are never copied.
 * Every constructor runs Initialize after the base constructor, so the three record lists start
 * empty instead of null.
 */
using RENVATECStrings;
using SPF.Client;
using SPF.Client.Actions;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using System;
using System.Collections.Generic;

namespace RENVATEC.Data
{
    public class RENVATECLoginKindRecord : RENVATECModel
    {
        public DateTime RENVATECLoginKindRecordStartTime { get; set; }
        public DateTime RENVATECLoginKindRecordEndTime { get; set; }
        public RENVATECWorkType RENVATECLoginKindRecordWorkType { get; set; }
        public string RENVATECLoginKindRecordSource { get; set; }

        public virtual RENVATECMachine RENVATECMachine { get; set; }
        public virtual RENVATECUser RENVATECUser { get; set; }
             
        public virtual List<RENVATECExecuteRecord> RENVATECExecuteRecords { get; set; }
        public virtual List<RENVATECException> RENVATECExceptions { get; set; }
        public virtual List<RENVATECUsingRecord> RENVATECUsingRecords { get; set; }
        /// <summary>
        /// Unlike the three lists, this link is not created by Initialize and stays null until it
        /// is set.
        /// </summary>
        public virtual RENVATECLinkedIn RENVATECLinkedIn { get; set; }

        public RENVATECLoginKindRecord()
            :base()
        {
            Initialize();
        }

        public RENVATECLoginKindRecord(string strUID)
            :base(strUID)
        {            
            Initialize();
        }

        public RENVATECLoginKindRecord(IObject obj)
            : base(obj) 
        {
            Initialize();            
        }

        #region Override
        //Copy IObject to RENVATEC Object
        public override void CopyFrom(IObject obj)
        {
            // A null read leaves the field unchanged, so a missing end time keeps its previous
            // value, which is DateTime.MinValue if the field was never set.
            object value;
            value = GetPropertyValue(obj, "IMMSLoginKindRecord", "RENVATECLoginKindRecordStartTime", typeof(DateTime));
            if (value != null) { RENVATECLoginKindRecordStartTime = (DateTime)value; }

            value = GetPropertyValue(obj, "IMMSLoginKindRecord", "RENVATECLoginKindRecordEndTime", typeof(DateTime));
            if (value != null) { RENVATECLoginKindRecordEndTime = (DateTime)value; }

            value = GetPropertyValue(obj, "IMMSLoginKindRecord", "RENVATECLoginKindRecordWorkType", typeof(RENVATECWorkType));
            if (value != null) { RENVATECLoginKindRecordWorkType = (RENVATECWorkType)value; }

            value = GetPropertyValue(obj, "IMMSLoginKindRecord", "RENVATECLoginKindRecordSource", typeof(string));
            if (value != null) { RENVATECLoginKindRecordSource = (string)value; }
        }

        //Copy RENVATEC Object to IObject
        public override bool CopyTo(IObject obj)
        {
            // The | operator evaluates every SetPropertyValue call, so all four fields are written
            // even when base.CopyTo already returned true. The result is true if any of the five
            // calls returned true.
            return(base.CopyTo(obj)
                | SetPropertyValue(obj, "IMMSLoginKindRecord", "RENVATECLoginKindRecordStartTime", typeof(DateTime), RENVATECLoginKindRecordStartTime)
                | SetPropertyValue(obj, "IMMSLoginKindRecord", "RENVATECLoginKindRecordEndTime", typeof(DateTime), RENVATECLoginKindRecordEndTime)
                | SetPropertyValue(obj, "IMMSLoginKindRecord", "RENVATECLoginKindRecordWorkType", typeof(RENVATECWorkType), RENVATECLoginKindRecordWorkType)
                | SetPropertyValue(obj, "IMMSLoginKindRecord", "RENVATECLoginKindRecordSource", typeof(string), RENVATECLoginKindRecordSource));

        }
        #endregion

        #region private function

        private void Initialize()
        {
            // Fresh lists replace whatever these properties held, so calling Initialize again
            // would drop records already added.
            RENVATECExecuteRecords = new List<RENVATECExecuteRecord>();
            RENVATECExceptions = new List<RENVATECException>();
            RENVATECUsingRecords = new List<RENVATECUsingRecord>();
        }

        #endregion
    }
}
