/*
 * Models one machine and converts it to and from an SPF IObject with the IMMSMachine interface,
 * adding derived views on top of the stored fields. CopyFrom fills defaults for missing text
 * fields and turns a seven-bit working-days mask into the seven day flags. CopyTo rebuilds that
 * mask from the day flags before writing it back, and CopyProperties copies the same fields from
 * another machine model. Read-only properties compute the expiry state against the current UTC
 * time, the picture URLs from the stored file or the category and type, and the program list from
 * the machine-program relations. Constructors create empty collections, so navigation lists are
 * not null after construction.
 */
using RENVATECStrings;
using SPF.Client;
using SPF.Client.Actions;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace RENVATEC.Data
{
    public class RENVATECMachine : RENVATECModel
    {
        public string RENVATECMachineDownloadFolder { get; set; }
        public DateTime RENVATECMachinePurchaseDate { get; set; }
        public bool RENVATECMachineStopFlag { get; set; }
        public DateTime RENVATECMachineExpiringDate { get; set; }
        public int RENVATECMachineExpiringWarningDays { get; set; }
        public string RENVATECMachineNote { get; set; }
        public double RENVATECMachineStandardTime { get; set; }
        public string RENVATECMachineCategory { get; set; }
        public string RENVATECMachineType { get; set; }
        public string RENVATECMachineProductionRate { get; set; }
        public string RENVATECMachineSerialNumber { get; set; }
        public bool RENVATECMachineHasCalibrationTask { get; set; }
        public DateTime RENVATECMachineLastCalibration { get; set; }
        public DateTime RENVATECMachineNextCalibration { get; set; }
        /// <summary>
        /// Bit mask of working days, bit 0 Monday through bit 6 Sunday. The value -1 means the
        /// machine has no schedule of its own. The private setter means only this class changes it.
        /// </summary>
        private int RENVATECMachineWorkingDaysPerWeek { get; set; }

        public bool RENVATECMachineProductionRateFlag { get; set; }
        public bool FromLinkedInToPowerDown { get; set; }
        /// <summary>
        /// RENVATECMachineWorkingDaysPerWeek flag
        /// </summary>
        public bool RENVATECMachineWorkingDaysFlag { get; set; }
        /// <summary>
        /// 是否為星期一工作日
        /// </summary>
        public bool IsMondaySelected { get; set; }
        /// <summary>
        /// 是否為星期二工作日
        /// </summary>
        public bool IsTuesdaySelected { get; set; }
        /// <summary>
        /// 是否為星期三工作日
        /// </summary>
        public bool IsWednesdaySelected { get; set; }
        /// <summary>
        /// 是否為星期四工作日
        /// </summary>
        public bool IsThursdaySelected { get; set; }
        /// <summary>
        /// 是否為星期五工作日
        /// </summary>
        public bool IsFridaySelected { get; set; }
        /// <summary>
        /// 是否為星期六工作日
        /// </summary>
        public bool IsSaturdaySelected { get; set; }
        /// <summary>
        /// 是否為星期日工作日
        /// </summary>
        public bool IsSundaySelected { get; set; }
                
        public virtual IList<RENVATECLinkedIn> RENVATECLinkedIns { get; set; }
        public virtual IList<RENVATECLoginKindRecord> RENVATECLoginKindRecords { get; set; }
        public virtual IList<RENVATECExecuteRecord> RENVATECExecuteRecords { get; set; }
        public virtual IList<RENVATECMachineProgramRel> RENVATECMachineProgramRels { get; set; }
        public virtual IList<RENVATECBatchProgram> RENVATECBatchPrograms { get; set; }
		public virtual IList<RENVATECUtilization> RENVATECUtilizations { get; set; }
		
		#region Factory

        public string RENVATECSubFactoryUID { get; set; }

        public string RENVATECFactoryUID { get; set; }
        public virtual RENVATECFactory RENVATECFactory { get; set; }



        #endregion 
				
		#region 機台照片
        public string RENVATECMachinePictureFile { get; set; }

        public bool RENVATECFilePictureChanged { get; set; }

        /// <summary>
        /// Computed on each read, and each read also rewrites RENVATECFilePictureSmallURL as a side
        /// effect.
        /// </summary>
        public string RENVATECFilePictureURL
        {
            get
            {
                return CreatePictureFileURL();
            }
        }

        /// <summary>
        /// Written only as a side effect of reading RENVATECFilePictureURL. It is null or out of
        /// date until that getter has run after the picture, type or category changes.
        /// </summary>
        public string RENVATECFilePictureSmallURL { get; set; }
		#endregion

        #region RENVATECProgramInformation

        /// <summary>
        /// Builds a new list on each read, so adding to or removing from it does not change
        /// RENVATECMachineProgramRels.
        /// </summary>
        public IList<RENVATECProgram> RENVATECPrograms
        {
            get
            {
                IList<RENVATECProgram> renvatecProgramList = new List<RENVATECProgram>();
                // When the relation list is null an empty list is returned rather than null, so
                // callers can always enumerate the result.
                if (RENVATECMachineProgramRels == null)
                    return renvatecProgramList;

                foreach (RENVATECMachineProgramRel rel in RENVATECMachineProgramRels)
                {
                    // The program is added as it is. A relation without a program adds a null
                    // entry, and two relations to the same program add it twice.
                    renvatecProgramList.Add(rel.RENVATECProgram);
                }

                return renvatecProgramList;
            }
        }

        #endregion
        /// <summary>
        /// 已註銷的機台
        /// </summary>
        public bool IsDisabled
        {
            get
            {                
                // Both conditions must hold: the stop flag is set and the current UTC time is at
                // or past the expiring date. CopyFrom sets a missing expiring date to the moment
                // of reading, so a stopped machine read without a date is disabled at once.
                return (RENVATECMachineStopFlag && (DateTime.Compare(DateTime.UtcNow, RENVATECMachineExpiringDate) >= 0));
            }
        }
        /// <summary>
        /// 即將註銷的機台
        /// </summary>
        public bool IsShowDisabledWarning
        {
            get
            {
                if (RENVATECMachineStopFlag)
                {
                    // The remaining days can be fractional or negative, so an already expired date
                    // also shows the warning. With a warning window of 7, an expiry 5.5 days away
                    // gives 5.5 <= 7 and returns true, while an expiry 7.2 days away returns
                    // false.
                    if ((RENVATECMachineExpiringDate - DateTime.UtcNow).TotalDays <= RENVATECMachineExpiringWarningDays)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        public bool HasPulseData { get; set; }
        public virtual IList<PulseHub> PulseHubs { get; set; }
        public virtual PulseTypeStates PulseTypeStates { get; set; }
        public virtual IList<PulseSensor> PulseSensors { get; set; }
		
        public virtual RENVATECOeeData RENVATECOeeData { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public RENVATECMachine()
            : base()
        {
            // Runs after the base constructor, so the collections exist before the caller gets the
            // instance.
            Initialize();                      
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="strUID"></param>
        public RENVATECMachine(string strUID)
            : base(strUID)
        {
            Initialize();
        }

        /// <summary>
        /// Constructor 
        /// </summary>
        /// <param name="obj"></param>
        public RENVATECMachine(IObject obj)
            : base(obj)
        {
            Initialize();
        }

        /// <summary>
        /// Copy properties from IObjects to Machine 
        /// </summary>
        /// <param name="obj"></param>
        public override void CopyFrom(IObject obj)
        {
            // A field whose read returns null keeps its value, except the expiring date, the four
            // text fields and the working-days mask, which get defaults below.
            object value;
            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachinePurchaseDate", typeof(DateTime));
            if (value != null) { RENVATECMachinePurchaseDate = (DateTime)value; }

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineNote", typeof(string));
            if (value != null) { RENVATECMachineNote = (string)value; }

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineDownloadFolder", typeof(string));
            if (value != null) { RENVATECMachineDownloadFolder = (string)value; }

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineStandardTime", typeof(double));
            if (value != null) { RENVATECMachineStandardTime = (double)value; }

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineStopFlag", typeof(bool));
            if (value != null) { RENVATECMachineStopFlag = (bool)value; }

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachinePictureFile", typeof(string));
            if (value != null) { RENVATECMachinePictureFile = (string)value; }

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineExpiringDate", typeof(DateTime));
            // A missing expiring date becomes the current UTC time rather than staying at
            // DateTime.MinValue, and that value feeds IsDisabled and IsShowDisabledWarning.
            if (value != null) { RENVATECMachineExpiringDate = (DateTime)value; }
            else { RENVATECMachineExpiringDate = DateTime.UtcNow; }


            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineExpiringWarningDays", typeof(int));
            if (value != null) { RENVATECMachineExpiringWarningDays = (int)value; }

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineCategory", typeof(string));
            // Category and type default to an empty string, not null. CreatePictureFileURL calls
            // Replace on both, and Replace would throw on null.
            RENVATECMachineCategory = value != null ? (string) value : "";

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineType", typeof(string));
            RENVATECMachineType = value != null ? (string) value : "";

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineProductionRate", typeof(string));
            RENVATECMachineProductionRate = value != null ? (string) value : "";
            // The flag mirrors whether a rate is present. CopyTo writes an empty rate whenever the
            // flag is false, so clearing the flag clears the stored rate on the next write.
            RENVATECMachineProductionRateFlag = !string.IsNullOrEmpty(RENVATECMachineProductionRate);
            
            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineWorkingDaysPerWeek", typeof(int));
            // A missing mask defaults to 31, which is bits 0 to 4, meaning Monday to Friday. A
            // value of -1 marks the machine as following its factory and clears
            // RENVATECMachineWorkingDaysFlag.
            RENVATECMachineWorkingDaysPerWeek = value == null ? 31 : (int) value;
            RENVATECMachineWorkingDaysFlag = (RENVATECMachineWorkingDaysPerWeek != -1);
            // This must run after the mask is assigned. For -1 it returns early, and the day flags
            // keep their earlier values until CopyFactoryWorkingDays fills them.
            SetWorkingDaysSelected();

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineSerialNumber", typeof(string));
            RENVATECMachineSerialNumber = value != null ? (string)value : "";

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineLastCalibration", typeof(DateTime));
            if (value != null) { RENVATECMachineLastCalibration = (DateTime)value; }

            value = GetPropertyValue(obj, "IMMSMachine", "RENVATECMachineNextCalibration", typeof(DateTime));
            if (value != null) { RENVATECMachineNextCalibration = (DateTime)value; }
        }

        /// <summary>
        /// Copy the properties to IObject
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override bool CopyTo(IObject obj)
        {            
            // flag collects the results of base.CopyTo and every SetPropertyValue, so the method
            // returns true if any of them did. The |= operator still runs every call.
            bool flag = base.CopyTo(obj);

            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachinePurchaseDate", typeof(DateTime), RENVATECMachinePurchaseDate);
            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineNote", typeof(string), RENVATECMachineNote);
            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineDownloadFolder", typeof(string), RENVATECMachineDownloadFolder);
            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineStandardTime", typeof(double), RENVATECMachineStandardTime);
            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineStopFlag", typeof(bool), RENVATECMachineStopFlag);
            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachinePictureFile", typeof(string), RENVATECMachinePictureFile);                        
            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineExpiringDate", typeof(DateTime), RENVATECMachineExpiringDate);
            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineExpiringWarningDays", typeof(int), RENVATECMachineExpiringWarningDays);
            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineCategory", typeof(string), RENVATECMachineCategory);
            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineType", typeof(string), RENVATECMachineType);

            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineSerialNumber", typeof(string), RENVATECMachineSerialNumber);

            // When the flag is false an empty string is written whatever the stored rate is, so
            // the rate is cleared in the object.
            if (RENVATECMachineProductionRateFlag)
            { flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineProductionRate", typeof(string), RENVATECMachineProductionRate); }
            else
            { flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineProductionRate", typeof(string), ""); }

            // The mask is rebuilt from the seven day flags before it is written, and this
            // overwrites the field. With RENVATECMachineWorkingDaysFlag false it becomes -1
            // whatever the day flags hold.
            RENVATECMachineWorkingDaysPerWeek = GetWorkingDaysValue();
            flag |= SetPropertyValue(obj, "IMMSMachine", "RENVATECMachineWorkingDaysPerWeek", typeof(int), RENVATECMachineWorkingDaysPerWeek);
            return flag;
        }

        /// <summary>
        /// Copy the properties from RENVATECMachine
        /// </summary>
        /// <param name="renvatecModel"></param>
        public override void CopyProperties(RENVATECModel renvatecModel)
        {
            // Base properties are copied first. If the argument is not a RENVATECMachine, the
            // method stops after them.
            base.CopyProperties(renvatecModel);
            RENVATECMachine renvatecMachine = renvatecModel as RENVATECMachine;
            
            if (renvatecMachine == null)
            {
                return;
            }

            RENVATECMachinePurchaseDate = renvatecMachine.RENVATECMachinePurchaseDate;
            RENVATECMachineNote = renvatecMachine.RENVATECMachineNote;
            RENVATECMachineDownloadFolder = renvatecMachine.RENVATECMachineDownloadFolder;
            RENVATECMachineStandardTime = renvatecMachine.RENVATECMachineStandardTime;
            RENVATECMachineStopFlag = renvatecMachine.RENVATECMachineStopFlag;

            RENVATECMachinePictureFile = renvatecMachine.RENVATECMachinePictureFile;
                        
            RENVATECMachineExpiringDate = renvatecMachine.RENVATECMachineExpiringDate;
            RENVATECMachineExpiringWarningDays = renvatecMachine.RENVATECMachineExpiringWarningDays;
            RENVATECMachineCategory = renvatecMachine.RENVATECMachineCategory;
            RENVATECMachineType = renvatecMachine.RENVATECMachineType;
            RENVATECMachineProductionRateFlag = renvatecMachine.RENVATECMachineProductionRateFlag;
            RENVATECMachineProductionRate = renvatecMachine.RENVATECMachineProductionRate;
            // The stored mask and RENVATECMachineWorkingDaysFlag are copied, and the day flags are set from the mask.
            RENVATECMachineWorkingDaysPerWeek = renvatecMachine.RENVATECMachineWorkingDaysPerWeek;
            RENVATECMachineWorkingDaysFlag = renvatecMachine.RENVATECMachineWorkingDaysFlag;
            // When the copied mask is -1 the day flags keep this instance's earlier values.
            SetWorkingDaysSelected();

            RENVATECMachineSerialNumber = renvatecMachine.RENVATECMachineSerialNumber;
            RENVATECMachineHasCalibrationTask = renvatecMachine.RENVATECMachineHasCalibrationTask;
            RENVATECMachineLastCalibration = renvatecMachine.RENVATECMachineLastCalibration;
            RENVATECMachineNextCalibration = renvatecMachine.RENVATECMachineNextCalibration;
        }

        /// <summary>
        /// Delete specific program which will not display the program in RENVATEC
        /// </summary>
        /// <param name="program"></param>
        public void Delete(RENVATECProgram program)
        {
            // A null program throws a NullReferenceException when its UID is read. The lookup goes
            // by UID through RENVATECPrograms, so a different instance with the same UID still
            // finds the machine's own program object.
            RENVATECProgram renvatecProgram = GetProgramByUID(program.UID);
            if (renvatecProgram != null && RENVATECMachineProgramRels != null)
            {
                // Relations are matched by reference to the found program, and only the first
                // match is removed. The program object itself is left alone.
                RENVATECMachineProgramRel rel = RENVATECMachineProgramRels.FirstOrDefault(r => r.RENVATECProgram == renvatecProgram);
                if (rel != null)
                {
                    RENVATECMachineProgramRels.Remove(rel);
                }
            }
        }

        protected override string CreatePictureFileURL()
        {
            // The base result is kept only when a picture file is stored, as the prefix the file
            // name is appended to; otherwise it is replaced.
            string strPicFileURL = base.CreatePictureFileURL();
            if (string.IsNullOrEmpty(RENVATECMachinePictureFile))
            {
                if (string.IsNullOrEmpty(RENVATECMachineType))
                {
                    // With no stored picture and no type, both URLs fall back to the generic
                    // image.
                    strPicFileURL = "Content/images/Machines_Black/CMMS-Generic/Generic.png";
                    RENVATECFilePictureSmallURL = "Content/images/Machines_Black/CMMS-Generic/Generic_small.png";
                    return strPicFileURL;
                }

                // Built from category and type. For category "A&B" and type "X Y" the URL is
                // Content/images/Machines_Black/A_B/X_Y.png, and the small URL ends in
                // X_Y_small.png.
                strPicFileURL = "Content/images/Machines_Black/" + RENVATECMachineCategory.Replace("&", "_") + "/" + RENVATECMachineType.Replace(" ", "_") + ".png";
                RENVATECFilePictureSmallURL = "Content/images/Machines_Black/" + RENVATECMachineCategory.Replace("&", "_") + "/" + RENVATECMachineType.Replace(" ", "_")  + "_small.png";                
            }
            else
            {
                strPicFileURL += RENVATECMachinePictureFile;
                // A stored picture has no separate small version, so both URLs are the same.
                RENVATECFilePictureSmallURL = strPicFileURL;                
            }

            return strPicFileURL;
        }

        /// <summary>
        /// 依工作週 取得非工作日
        /// </summary>
        /// <returns></returns>
        public List<DayOfWeek> GetNonWorkingDays()
        {
            // Each unselected day is added in order from Monday to Sunday. With all seven selected
            // the list is empty, and with the default mask 31 it holds Saturday and Sunday.
            List<DayOfWeek> dayList = new List<DayOfWeek>();

            if (!IsMondaySelected)
                dayList.Add(DayOfWeek.Monday);

            if (!IsTuesdaySelected)
                dayList.Add(DayOfWeek.Tuesday);

            if (!IsWednesdaySelected)
                dayList.Add(DayOfWeek.Wednesday);

            if (!IsThursdaySelected)
                dayList.Add(DayOfWeek.Thursday);

            if (!IsFridaySelected)
                dayList.Add(DayOfWeek.Friday);

            if (!IsSaturdaySelected)
                dayList.Add(DayOfWeek.Saturday);

            if (!IsSundaySelected)
                dayList.Add(DayOfWeek.Sunday);

            return dayList;
        }
        #region private function

        /// <summary>
        /// Returns a factory made from the first end-1 object of an RENVATECFactoryMachines relation
        /// whose class is RENVATECFactory; null if none.
        /// </summary>
        private RENVATECFactory GetFactory(IObject objMachine)
        {
            if (objMachine == null)
                return null;

            // The machine sits at end 2 of the RENVATECFactoryMachines relation, so its factory is
            // read from end 1. A missing relation set gives null.
            IRelDictionary relDictionary = objMachine.GetEnd2Relationships().GetRels("RENVATECFactoryMachines");
            if (relDictionary == null) return null;
            IObjectEnumerator enumerator = (IObjectEnumerator)((IObjectDictionary)relDictionary).GetEnumerator();
            while (enumerator.MoveNext())
            {
                // Entries that do not expose an IRel interface are skipped.
                IRel rel = enumerator.Value.Interfaces["IRel"] as IRel;
                if (rel != null)
                {
                    IObject end1 = rel.GetEnd1();
                    // Only an end-1 object of class RENVATECFactory is accepted, and the first one
                    // found wins.
                    if (end1.ClassDefinitionUID == "RENVATECFactory")
                    {
                        return new RENVATECFactory(end1);
                    }
                }   
            }

            return null;
        }

        /// <summary>
        /// Reads RENVATECPrograms, which rebuilds the list on each call.
        /// </summary>
        private RENVATECProgram GetProgramByUID(string UID)
        {
            if (RENVATECPrograms != null)
            {
                // This reads RENVATECPrograms, which builds the whole program list again. The
                // first program with an equal UID is returned, or null when none matches.
                return RENVATECPrograms.Where(p => p.UID == UID).FirstOrDefault();
            }

            return null;
        }

        private void Initialize()
        {
            // Creates empty collections and fresh pulse-state and OEE objects, replacing any
            // earlier values, so these navigation members are not null after construction.
            RENVATECLoginKindRecords = new List<RENVATECLoginKindRecord>();
            RENVATECMachineProgramRels = new List<RENVATECMachineProgramRel>();
            RENVATECExecuteRecords = new List<RENVATECExecuteRecord>();
            RENVATECBatchPrograms = new List<RENVATECBatchProgram>();            
            RENVATECLinkedIns = new List<RENVATECLinkedIn>();
			RENVATECUtilizations = new List<RENVATECUtilization>();

            PulseHubs = new List<PulseHub>();
            PulseSensors = new List<PulseSensor>();
            PulseTypeStates = new PulseTypeStates();

            RENVATECOeeData = new RENVATECOeeData();
        }

        private int GetWorkingDaysValue()
        {
            // With the flag off the machine follows its factory schedule, which is stored as -1.
            if (!RENVATECMachineWorkingDaysFlag)
                return -1;

            // The value starts at 0. Each selected day sets its bit, and the clears for unselected
            // days change nothing, so the result is the sum of the set bits. Monday, Wednesday and
            // Friday give 1 + 4 + 16 = 21, and all seven days give 127.
            int isSelected = 0;

            if (IsMondaySelected)
            { isSelected |= 1; }
            else
            { isSelected &= 0xfffe; }

            if (IsTuesdaySelected)
            { isSelected |= 2; }
            else
            { isSelected &= 0xfffd; }

            if (IsWednesdaySelected)
            { isSelected |= 4; }
            else
            { isSelected &= 0xfffb; }

            if (IsThursdaySelected)
            { isSelected |= 8; }
            else
            { isSelected &= 0xfff7; }

            if (IsFridaySelected)
            { isSelected |= 16; }
            else
            { isSelected &= 0xffef; }

            if (IsSaturdaySelected)
            { isSelected |= 32; }
            else
            { isSelected &= 0xffdf; }

            if (IsSundaySelected)
            { isSelected |= 64; }
            else
            { isSelected &= 0xffbf; }

            return isSelected;
        }

        private void SetWorkingDaysSelected() 
        {
            int nValue = RENVATECMachineWorkingDaysPerWeek;
            // A negative mask, including -1, leaves the day flags untouched.
            if (nValue < 0)
                return;

            int [] nShift = new int[7];
            // Reads the low seven bits, lowest first, so bit 0 is Monday and bit 6 is Sunday;
            // higher bits are ignored. For 21 the bits are 1,0,1,0,1,0,0, which selects Monday,
            // Wednesday and Friday.
            for (int i = 0; i < 7; i++)
            {
                nShift[i] = nValue & 1;
                nValue >>= 1;
            }

            IsMondaySelected = Convert.ToBoolean(nShift[0]);
            IsTuesdaySelected = Convert.ToBoolean( nShift[1]);
            IsWednesdaySelected = Convert.ToBoolean( nShift[2]);
            IsThursdaySelected = Convert.ToBoolean( nShift[3]);
            IsFridaySelected = Convert.ToBoolean( nShift[4]);
            IsSaturdaySelected = Convert.ToBoolean( nShift[5]);
            IsSundaySelected = Convert.ToBoolean( nShift[6]);
        }


        public void CopyFactoryWorkingDays()
        {
            // Copies the factory's day flags only when a factory is loaded and the machine has no
            // schedule of its own. The mask stays -1, so CopyTo still writes -1.
            if (RENVATECFactory != null && !RENVATECMachineWorkingDaysFlag)
            {
                this.IsMondaySelected = this.RENVATECFactory.IsMondaySelected;
                this.IsTuesdaySelected = this.RENVATECFactory.IsTuesdaySelected;
                this.IsWednesdaySelected = this.RENVATECFactory.IsWednesdaySelected;
                this.IsThursdaySelected = this.RENVATECFactory.IsThursdaySelected;
                this.IsFridaySelected = this.RENVATECFactory.IsFridaySelected;
                this.IsSaturdaySelected = this.RENVATECFactory.IsSaturdaySelected;
                this.IsSundaySelected = this.RENVATECFactory.IsSundaySelected;
            }
        }
        #endregion
    }
}
