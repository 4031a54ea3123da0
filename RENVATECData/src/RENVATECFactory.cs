/*
 * Represents a factory with contact details, production rate and currency, a machine-expiry
 * warning day count, a picture file, a working-week setting and a user-data collection flag. It
 * also holds collections of machines, categories, program links and report data. The working week
 * is stored on IMMSFactory as one integer bitmask but edited through seven day flags: CopyFrom
 * reads the mask and unpacks it into the flags, and CopyTo packs the flags back into the mask
 * before writing it. The machine state counters and the picture-changed flag are in-memory values
 * that neither CopyFrom nor CopyTo maps.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SPF.Client;
using SPF.Client.Schema.Interface;
using RENVATECStrings;

namespace RENVATEC.Data
{
    public class RENVATECFactory : RENVATECModel
    {
        public string RENVATECFactoryAddress { get; set; }

        public string RENVATECFactoryContactName { get; set; }

        public string RENVATECFactoryPhoneNumber { get; set; }

        public int RENVATECFactoryMachineExpWarningDays { get; set; }

        public string RENVATECFactoryProductionRate { get; set; }

        public string RENVATECFactoryProductionCurrency { get; set; }

        /// <summary>
        /// 每周工作天数：0～127，此记录每天是否是工作日
        /// </summary>
        public int RENVATECFactoryWorkingDaysPerWeek { get; set; }

        /// <summary>
        /// 用户数据是否需要Collect，默认是需要
        /// </summary>
        public bool RENVATECFactoryCollectUserData { get; set; }

        public virtual IList<RENVATECMachine> RENVATECMachines { get; set; }
        public virtual IList<RENVATECCategory> RENVATECCategorys { get; set; }
        public virtual IList<RENVATECFactoryProgramRel> RENVATECFactoryProgramRels { get; set; }
        public virtual IList<RENVATECReportData> RENVATECReportDatas { get; set; }
        public virtual RENVATECOeeData RENVATECOeeData { get; set; }

        public string RENVATECFactoryPictureFile { get; set; }
        public bool RENVATECFilePictureChanged { get; set; }
        /// <summary>
        /// Recomputed on every read from the current picture file name through
        /// CreatePictureFileURL.
        /// </summary>
        public string RENVATECFilePictureURL { get { return CreatePictureFileURL(); } }
        /// <summary>
        /// These four counts are not read or written by CopyFrom, CopyTo or CopyProperties.
        /// </summary>
        public int MachinePowereddownCount { get; set; }
        public int MachineIdleCount { get; set; }
        public int MachineBusyCount { get; set; }
        public int MachineExceptionCount { get; set; }
        /// <summary>
        /// The seven day flags are the editable form of RENVATECFactoryWorkingDaysPerWeek. Bit 0 is
        /// Monday, bit 1 Tuesday, and so on up to bit 6 for Sunday.
        /// </summary>
        public bool IsMondaySelected { get; set; }
        public bool IsTuesdaySelected { get; set; }
        public bool IsWednesdaySelected { get; set; }
        public bool IsThursdaySelected { get; set; }
        public bool IsFridaySelected { get; set; }
        public bool IsSaturdaySelected { get; set; }
        public bool IsSundaySelected { get; set; }

        public RENVATECFactory()
            :base()
        {
            Initialize();
        }

        public RENVATECFactory(string UID)
            :base(UID)
        {
            Initialize();
        }

        public RENVATECFactory(IObject obj)
            : base(obj)
        {
            Initialize();
        }

        /// <summary>
        /// The first five values keep their current setting when the object returns null. The last
        /// four fall back to fixed defaults instead.
        /// </summary>
        public override void CopyFrom(IObject obj)
        {
            var val = GetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryAddress", typeof(string));
            if (val != null)
                RENVATECFactoryAddress = (string)val;

            val = GetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryContactName", typeof(string));
            if (val != null)
                RENVATECFactoryContactName = (string)val;

            val = GetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryPhoneNumber", typeof(string));
            if (val != null)
                RENVATECFactoryPhoneNumber = (string)val;

            val = GetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryPictureFile", typeof(string));
            if (val != null)
                RENVATECFactoryPictureFile = (string)val;

            val = GetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryMachineExpWarningDays", typeof(int));
            if (val != null)
                RENVATECFactoryMachineExpWarningDays = (int)val;

            val = GetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryProductionRate", typeof(string));
            // Unlike the fields above, a missing rate resets to an empty string rather than
            // keeping the previous value.
            RENVATECFactoryProductionRate = (val != null) ? (string)val : "";

            val = GetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryProductionCurrency", typeof(string));
            RENVATECFactoryProductionCurrency = (val != null) ? (string)val : "";

            val = GetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryWorkingDaysPerWeek", typeof(int));
            // A missing mask defaults to 31 (binary 0011111), which turns Monday to Friday on and
            // the weekend off. The day flags are then rebuilt from whichever value was chosen.
            RENVATECFactoryWorkingDaysPerWeek = (val != null) ? (int)val : 31;
            SetWorkingDyasSelected();

            val = GetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryCollectUserData", typeof(bool));
            // A missing value defaults to true, so user data is collected unless the object says
            // otherwise.
            RENVATECFactoryCollectUserData = (val != null) ? (bool)val : true;
        }


        public override bool CopyTo(IObject obj)
        {
            bool changed = base.CopyTo(obj);

            // Description is compared and copied directly on the object rather than through
            // SetPropertyValue, and a difference sets the flag.
            if (!string.Equals(obj.Description, Description))
            {
                obj.Description = Description;
                changed = true;
            }

            changed |= SetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryAddress", typeof(string), RENVATECFactoryAddress);
            changed |= SetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryContactName", typeof(string), RENVATECFactoryContactName);
            changed |= SetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryPhoneNumber", typeof(string), RENVATECFactoryPhoneNumber);
            changed |= SetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryPictureFile", typeof(string), RENVATECFactoryPictureFile);
            changed |= SetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryMachineExpWarningDays", typeof(int), RENVATECFactoryMachineExpWarningDays);
            changed |= SetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryProductionRate", typeof(string), RENVATECFactoryProductionRate);
            changed |= SetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryProductionCurrency", typeof(string), RENVATECFactoryProductionCurrency);
            // The mask is rebuilt from the seven day flags before it is written. A value assigned
            // directly to RENVATECFactoryWorkingDaysPerWeek is replaced here by whatever the flags
            // hold.
            RENVATECFactoryWorkingDaysPerWeek = GetWorkingDaysValue();
            changed |= SetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryWorkingDaysPerWeek", typeof(int), RENVATECFactoryWorkingDaysPerWeek);
            changed |= SetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryCollectUserData", typeof(bool), RENVATECFactoryCollectUserData);

            return changed;
        }

        /// <summary>
        /// Copies only when the argument is a RENVATECFactory; otherwise just the base copy runs.
        /// The mask is copied, but the day flags, counters and collections are not, so the flags
        /// keep their current values.
        /// </summary>
        public override void CopyProperties(RENVATECModel renvatecModel)
        {
            base.CopyProperties(renvatecModel);

            var renvatecFactory = renvatecModel as RENVATECFactory;

            if (renvatecFactory == null)
                return;

            RENVATECFactoryAddress = renvatecFactory.RENVATECFactoryAddress;
            RENVATECFactoryContactName = renvatecFactory.RENVATECFactoryContactName;
            RENVATECFactoryPhoneNumber = renvatecFactory.RENVATECFactoryPhoneNumber;
            RENVATECFactoryPictureFile = renvatecFactory.RENVATECFactoryPictureFile;
            RENVATECFactoryMachineExpWarningDays = renvatecFactory.RENVATECFactoryMachineExpWarningDays;
            RENVATECFactoryProductionRate = renvatecFactory.RENVATECFactoryProductionRate;
            RENVATECFactoryProductionCurrency = renvatecFactory.RENVATECFactoryProductionCurrency;
            RENVATECFactoryWorkingDaysPerWeek = renvatecFactory.RENVATECFactoryWorkingDaysPerWeek;
            RENVATECFactoryCollectUserData = renvatecFactory.RENVATECFactoryCollectUserData;
        }

        /// <summary>
        /// Finds the stored machine by UID rather than by reference, so a different instance with
        /// the same UID removes the stored one. No match does nothing, and a null machine throws
        /// when its UID is read.
        /// </summary>
        public void Delete(RENVATECMachine machine)
        {
            RENVATECMachine delete = GetMachineByUID(machine.UID);

            if (delete != null && RENVATECMachines.Contains(delete))
                RENVATECMachines.Remove(delete);
        }

        /// <summary>
        /// A null or empty file name gives the default factory image path instead of the base URL.
        /// Otherwise the file name is appended to whatever the base returns; a base of "pics/" and
        /// a file of "f1.png" give "pics/f1.png".
        /// </summary>
        protected override string CreatePictureFileURL()
        {
            string newURL = base.CreatePictureFileURL();

            if (string.IsNullOrEmpty(RENVATECFactoryPictureFile))
            {
                newURL = @"Content/images/DefaultImages/DefaultFactory_Black.png";
            }
            else
            {
                newURL += RENVATECFactoryPictureFile;
            }

            return newURL;
        }

        /// <summary>
        /// Writes only the picture file property, not the other fields CopyTo sends, and discards
        /// the result.
        /// </summary>
        public void SetRENVATECFactoryPictureFile(IObject obj)
        {
            SetPropertyValue(obj, "IMMSFactory", "RENVATECFactoryPictureFile", typeof(string), RENVATECFactoryPictureFile);
        }

        /// <summary>
        /// Lists the days whose flag is off, in order from Monday to Sunday. With the default mask
        /// of 31, it returns Saturday and Sunday.
        /// </summary>
        public List<DayOfWeek> GetNonWorkingDays()
        {
            List<DayOfWeek> days = new List<DayOfWeek>();

            if (!IsMondaySelected)
            {
                days.Add(DayOfWeek.Monday);
            }
            if (!IsTuesdaySelected)
            {
                days.Add(DayOfWeek.Tuesday);
            }
            if (!IsWednesdaySelected)
            {
                days.Add(DayOfWeek.Wednesday);
            }
            if (!IsThursdaySelected)
            {
                days.Add(DayOfWeek.Thursday);
            }
            if (!IsFridaySelected)
            {
                days.Add(DayOfWeek.Friday);
            }
            if (!IsSaturdaySelected)
            {
                days.Add(DayOfWeek.Saturday);
            }
            if (!IsSundaySelected)
            {
                days.Add(DayOfWeek.Sunday);
            }

            return days;
        }

        /// <summary>
        /// Returns null when the list is null or no machine has the UID. If UIDs repeat, the first
        /// match wins.
        /// </summary>
        private RENVATECMachine GetMachineByUID(string UID)
        {
            if (RENVATECMachines != null)
                return RENVATECMachines.FirstOrDefault(p => p.UID == UID);

            return null;
        }

        /// <summary>
        /// Every constructor calls this, so the collections start empty and an OEE data object
        /// exists.
        /// </summary>
        private void Initialize()
        {
            RENVATECMachines = new List<RENVATECMachine>();
            RENVATECCategorys = new List<RENVATECCategory>();
            RENVATECFactoryProgramRels = new List<RENVATECFactoryProgramRel>();
            RENVATECReportDatas = new List<RENVATECReportData>();
            RENVATECOeeData = new RENVATECOeeData();
        }

        /// <summary>
        /// Sets bit n for each selected day. Because val starts at 0, only the |= branches affect
        /// the result. For example, Monday, Wednesday and Friday give 1 + 4 + 16 = 21.
        /// </summary>
        private int GetWorkingDaysValue()
        {
            int val = 0;

            if (IsMondaySelected)
            {
                val |= 0x01;
            }
            else
            {
                val &= 0xFFFE;
            }

            if (IsTuesdaySelected)
            {
                val |= 0x02;
            }
            else
            {
                val &= 0xFFFD;
            }

            if (IsWednesdaySelected)
            {
                val |= 0x04;
            }
            else
            {
                val &= 0xFFFB;
            }

            if (IsThursdaySelected)
            {
                val |= 0x08;
            }
            else
            {
                val &= 0xFFF7;
            }

            if (IsFridaySelected)
            {
                val |= 0x10;
            }
            else
            {
                val &= 0xFFEF;
            }

            if (IsSaturdaySelected)
            {
                val |= 0x20;
            }
            else
            {
                val &= 0xFFDF;
            }

            if (IsSundaySelected)
            {
                val |= 0x40;
            }
            else
            {
                val &= 0xFFBF;
            }

            return val;
        }

        /// <summary>
        /// Reads the lowest seven bits of the mask, Monday first, and ignores higher bits. For
        /// example, 21 (binary 0010101) turns on Monday, Wednesday and Friday and turns the other
        /// four off.
        /// </summary>
        private void SetWorkingDyasSelected()
        {
            int val = RENVATECFactoryWorkingDaysPerWeek;
            int[] bitVal = new int[7];

            for (int i = 0; i < 7; i++)
            {
                bitVal[i] = val & 0x01;
                val >>= 1;
            }

            IsMondaySelected = Convert.ToBoolean(bitVal[0]);
            IsTuesdaySelected = Convert.ToBoolean(bitVal[1]);
            IsWednesdaySelected = Convert.ToBoolean(bitVal[2]);
            IsThursdaySelected = Convert.ToBoolean(bitVal[3]);
            IsFridaySelected = Convert.ToBoolean(bitVal[4]);
            IsSaturdaySelected = Convert.ToBoolean(bitVal[5]);
            IsSundaySelected = Convert.ToBoolean(bitVal[6]);
        }
    }
}
