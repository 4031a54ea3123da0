/*
 * Maps an exception record between this model and the IMMSException interface of an SPF object.
 * CopyFrom reads the content, error count, start time and end time, and sets each one only when
 * the object returns a value. CopyTo writes the same four values after the base copy and combines
 * every result into one flag. The record can point to an execute record, a machine and a
 * login-kind record, none of which are mapped here.
 */
using System;
using System.Collections.Generic;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data
{
    public class RENVATECException : RENVATECModel
    {
        public DateTime RENVATECExceptionStartTime { get; set; }

        public int RENVATECExceptionType { get; set; }

        public string RENVATECExceptionContent { get; set; }

        public int RENVATECErrorType { get; set; }

        public DateTime RENVATECExceptionEndTime { get; set; }

        public int RENVATECErrorCount { get; set; }

        public virtual RENVATECExecuteRecord RENVATECExecuteRecord { get; set; }

        public virtual RENVATECMachine RENVATECMachine { get; set; }

        public virtual RENVATECLoginKindRecord RENVATECLoginKindRecord { get; set; }

        public RENVATECException()
            : base()
        { }

        public RENVATECException(string strUID)
            : base(strUID)
        { }

        public RENVATECException(IObject obj)
            : base(obj)
        { }

        /// <summary>
        /// RENVATECExceptionType and RENVATECErrorType are not read here, and CopyTo does not write them
        /// either.
        /// </summary>
        public override void CopyFrom(IObject obj)
        {
            // A null result leaves the current value in place, so a property the object lacks does
            // not overwrite defaults or earlier values.
            var val = GetPropertyValue(obj, "IMMSException", "RENVATECExceptionContent", typeof(string));

            if (val != null)
                RENVATECExceptionContent = (string)val;

            // The property name here differs from the C# member name RENVATECErrorCount.
            val = GetPropertyValue(obj, "IMMSException", "RENVATECExceptionErrorCount", typeof(int));

            if (val != null)
                RENVATECErrorCount = (int)val;

            val = GetPropertyValue(obj, "IMMSException", "RENVATECExceptionStartTime", typeof(DateTime));

            if (val != null)
                RENVATECExceptionStartTime = (DateTime)val;

            val = GetPropertyValue(obj, "IMMSException", "RENVATECExceptionEndTime", typeof(DateTime));

            if (val != null)
                RENVATECExceptionEndTime = (DateTime)val;
        }

        public override bool CopyTo(IObject obj)
        {
            // Uses |= rather than ||, so every SetPropertyValue call runs even after the flag is
            // already true. The result is true if the base copy or any single write returned true.
            bool system = base.CopyTo(obj);

            system |= SetPropertyValue(obj, "IMMSException", "RENVATECExceptionContent", typeof(string), this.RENVATECExceptionContent);
            system |= SetPropertyValue(obj, "IMMSException", "RENVATECExceptionErrorCount", typeof(int), this.RENVATECErrorCount);

            system |= SetPropertyValue(obj, "IMMSException", "RENVATECExceptionStartTime", typeof(DateTime), this.RENVATECExceptionStartTime);
            system |= SetPropertyValue(obj, "IMMSException", "RENVATECExceptionEndTime", typeof(DateTime), this.RENVATECExceptionEndTime);

            return system;
        }
    }
}
