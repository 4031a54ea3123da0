/*
 * Describes one execution run. It holds start and end times, routine name, online and
 * external-program flags, and work type. It links to a user, machine, program, login-kind record
 * and task, and owns lists of reports, exceptions and idle records. CopyFrom and CopyTo map only
 * the two times, the routine name and the two flags through IMMSExecuteRecord; report note,
 * deviation flag and work type are not mapped there. Every constructor runs Initialize, so the
 * three child lists start empty rather than null.
 */
using System;
using System.Collections.Generic;
using SPF.Client.Schema.Interface;
using SPF;
namespace RENVATEC.Data
{
    public class RENVATECExecuteRecord : RENVATECModel
    {
        /// <summary>
        /// 执行开始的时间
        /// </summary>
        public DateTime RENVATECExecuteRecordStartTime { get; set; }
        /// <summary>
        /// 执行结束的时间
        /// </summary>
        public DateTime RENVATECExecuteRecordEndTime { get; set; }

        public string RENVATECExecuteRecordRoutineName { get; set; }

        public bool RENVATECExecuteRecordIsOnline { get; set; }

        public bool RENVATECExecuteRecordIsExternalProgram { get; set; }

        public string RENVATECExecuteRecordReportNote { get; set; }

        public bool RENVATECExecuteRecordOutDevation { get; set; }

        public RENVATECWorkType RENVATECExecuteRecordWorkType { get; set; }

        public virtual RENVATECUser RENVATECUser { get; set; }
        public virtual RENVATECMachine RENVATECMachine { get; set; }
        public virtual RENVATECProgram RENVATECProgram { get; set; }
        public virtual RENVATECLoginKindRecord RENVATECLoginKindRecord { get; set; }

        public virtual List<RENVATECReport> RENVATECReports { get; set; }
        public virtual List<RENVATECException> RENVATECExceptions { get; set; }
        public virtual List<RENVATECExecuteIdleRecord> RENVATECExecuteIdleRecords { get; set; }

        public virtual MESTask MESTask { get; set; }
        /// <summary>
        /// When true, RENVATECExecuteRecordDuration returns the report note instead of a computed
        /// time span.
        /// </summary>
        private bool _isExceptionType = false;
        public bool IsExceptionType
        {
            get { return _isExceptionType; }
            set { _isExceptionType = value; }
        }
        /// <summary>
        /// Returns an empty string when either time is DateTime.MinValue, which is treated as
        /// unset. Otherwise the span is rounded to whole seconds and printed in TimeSpan form. For
        /// example, 10:00:00 to 11:30:45.6 is 5445.6 s, which rounds to 5446 and shows as
        /// "01:30:46". A span of a day or more gets a day prefix such as "1.02:00:00", and an end
        /// before the start gives a leading minus.
        /// </summary>
        public string RENVATECExecuteRecordDuration
        {
            get
            {
                if (!_isExceptionType)
                {
                    if (RENVATECExecuteRecordEndTime == DateTime.MinValue || RENVATECExecuteRecordStartTime == DateTime.MinValue)
                        return string.Empty;

                    TimeSpan time = RENVATECExecuteRecordEndTime - RENVATECExecuteRecordStartTime;
                    TimeSpan ts = new TimeSpan(0, 0, 0, Convert.ToInt32(time.TotalSeconds));
                    return ts.ToString();
                }
                return RENVATECExecuteRecordReportNote;
            }
        }

        public string RENVATECExecuteRecordStartTimeString
        {
            get
            {
                // MMMM gives the full month name in the current culture, followed by a two-digit
                // day, a four-digit year and 24-hour time.
                return RENVATECExecuteRecordStartTime.ToString("MMMM dd, yyyy HH:mm");
            }
        }
        public RENVATECExecuteRecord()
            : base()
        {
            Initialize();
        }

        public RENVATECExecuteRecord(string strUID)
            : base(strUID)
        {
            Initialize();
        }

        public RENVATECExecuteRecord(IObject obj)
            : base(obj)
        {
            Initialize();
        }

        /// <summary>
        /// Each value is assigned only when the lookup returns non-null, so absent properties keep
        /// what the constructor or an earlier copy set.
        /// </summary>
        public override void CopyFrom(IObject obj)
        {
            var val = GetPropertyValue(obj, "IMMSExecuteRecord", "RENVATECExecuteRecordStartTime", typeof(DateTime));
            if (val != null)
                RENVATECExecuteRecordStartTime = (DateTime)val;

            val = GetPropertyValue(obj, "IMMSExecuteRecord", "RENVATECExecuteRecordEndTime", typeof(DateTime));
            if (val != null)
                RENVATECExecuteRecordEndTime = (DateTime)val;

            val = GetPropertyValue(obj, "IMMSExecuteRecord", "RENVATECExecuteRecordRoutineName", typeof(string));
            if (val != null)
                RENVATECExecuteRecordRoutineName = (string)val;

            val = GetPropertyValue(obj, "IMMSExecuteRecord", "RENVATECExecuteRecordIsOnline", typeof(bool));
            if (val != null)
                RENVATECExecuteRecordIsOnline = (bool)val;

            val = GetPropertyValue(obj, "IMMSExecuteRecord", "RENVATECExecuteRecordIsExternalProgram", typeof(bool));
            if (val != null)
                RENVATECExecuteRecordIsExternalProgram = (bool)val;
        }
        public override bool CopyTo(IObject obj)
        {
            // |= keeps every write running; the result is true if the base copy or any write
            // returned true.
            bool val = base.CopyTo(obj);

            val |= SetPropertyValue(obj, "IMMSExecuteRecord", "RENVATECExecuteRecordStartTime", typeof(DateTime), RENVATECExecuteRecordStartTime);
            val |= SetPropertyValue(obj, "IMMSExecuteRecord", "RENVATECExecuteRecordEndTime", typeof(DateTime), RENVATECExecuteRecordEndTime);
            val |= SetPropertyValue(obj, "IMMSExecuteRecord", "RENVATECExecuteRecordRoutineName", typeof(string), RENVATECExecuteRecordRoutineName);
            val |= SetPropertyValue(obj, "IMMSExecuteRecord", "RENVATECExecuteRecordIsOnline", typeof(bool), RENVATECExecuteRecordIsOnline);
            val |= SetPropertyValue(obj, "IMMSExecuteRecord", "RENVATECExecuteRecordIsExternalProgram", typeof(bool), RENVATECExecuteRecordIsExternalProgram);

            return val;
        }

        /// <summary>
        /// Gives the three child collections empty lists so callers can add to them without a null
        /// check.
        /// </summary>
        private void Initialize()
        {
            RENVATECReports = new List<RENVATECReport>();
            RENVATECExceptions = new List<RENVATECException>();
            RENVATECExecuteIdleRecords = new List<RENVATECExecuteIdleRecord>();
        }
    }
}
