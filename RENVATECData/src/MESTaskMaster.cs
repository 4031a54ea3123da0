using System;
using System.Collections;
using System.Linq;
using System.Collections.Generic;
using System.Security.Cryptography;

using RENVATEC.Data;

using SPF.Client;
using SPF.Client.Schema;
using SPF.Client.Schema.Element;
using SPF.Client.Schema.Basic;
using SPF.Client.Schema.Schema.NST;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Enumeration;

namespace RENVATEC.Data
{
    /// <summary>
    /// Groups the tasks for one production order and selects the current task by tool type.
    /// </summary>
    public class MESTaskMaster : RENVATECModel
    {
        #region Encapsulation
        
        /// <summary>
        /// Production Order for this Task.
        /// </summary>
        public string MESTaskMasterProcessId { get; set; }

        /// <summary>
        /// The Production Order operation.
        /// </summary>
        public string MESTaskMasterLotId { get; set; }

        /// <summary>
        /// The loop number for the task.
        /// </summary>
        public string MESTaskMasterLoopNo { get; set; }

        /// <summary>
        /// The technical drawing id for the task.
        /// </summary>
        public string MESTaskMasterDrawingId { get; set; }

        /// <summary>
        /// The code for the product attached to the task.
        /// </summary>
        public string MESTaskMasterProductcode { get; set; }

        /// <summary>
        /// The work section that is responsible for performing the task.
        /// </summary>
        public string MESTaskMasterWorksection { get; set; }

        /// <summary>
        /// The batch number for the inspection.
        /// </summary>
        public string MESTaskMasterBatchNumber { get; set; }

        /// <summary>
        /// The flight number for the inspection.
        /// </summary>
        public string MESTaskMasterFlightNumber { get; set; }

        /// <summary>
        /// Stored status of the master itself, separate from MESTaskMasterCurrentStatus, which
        /// comes from the current task.
        /// </summary>
        public string MESTaskMasterStatus { get; set; }

        /// <summary>
        /// The tool type used to select the current MES task.
        /// </summary>
        public string CurrentToolType { get; set; }

        /// <summary>
        /// Not filled by CopyFrom; MESTaskMasterToolTypes falls back to "0" while it is null.
        /// </summary>
        public virtual MESInspectionPlan MESInspectionPlan { get; set; }

        /// <summary>
        /// The current MES Task.
        /// </summary>
        public virtual MESTask CurrentMESTask { get; set; }

        /// <summary>
        /// All the MES tasks that belong to this task master.
        /// </summary>
        public virtual IList<MESTask> MESTasks { get; set; }

        /// <summary>
        /// This gets the current loopnumber.
        /// </summary>
        public string MESTaskMasterCurrentLoopNo
        {
            get
            {
                // "0" is returned both when there is no current task and when its loop is empty,
                // so the two cases look the same.
                if (CurrentMESTask == null || string.IsNullOrEmpty(CurrentMESTask.MESTaskCurrentLoop))
                {
                    return "0";
                }
                return CurrentMESTask.MESTaskCurrentLoop;
            }
        }

        /// <summary>
        /// Gets the current status for the taskmaster current mestask (inspection)
        /// </summary>
        public string MESTaskMasterCurrentStatus
        {
            get
            {
                // Without a current task or status this reports "Ready", never null or empty.
                if (CurrentMESTask == null || string.IsNullOrEmpty(CurrentMESTask.MESTaskStatus))
                {
                    return "Ready";
                }
                return CurrentMESTask.MESTaskStatus;
            }
        }
        /// <summary>
        /// Property for the tools string. 
        /// </summary>
        public string MESTaskMasterToolTypes
        {
            get
            {
                // Falls back to "0", the same sentinel the loop number uses.
                if (MESInspectionPlan == null || string.IsNullOrEmpty(MESInspectionPlan.MESInspectionPlanToolType))
                {
                    return "0";
                }
                return MESInspectionPlan.MESInspectionPlanToolType;
            }
        }

        #endregion

        #region Constructors
        public MESTaskMaster()
            : base()
        {
            this.Initialize();
        }

        public MESTaskMaster(string UID)
            : base(UID)
        {
            this.Initialize();
        }

        public MESTaskMaster(IObject obj)
            : base(obj)
        {
            this.Initialize();
        }
        #endregion

        #region Data Functions
        /// <summary>
        /// Copy data from IObject to this instance
        /// </summary>
        /// <param name="obj">IObject object</param>
        public override void CopyFrom(IObject obj)
        {
            Object o;

            // This property hold the MES Operation Id
            o = GetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterProcessId", typeof(string));
            if (o != null)
            {
                MESTaskMasterProcessId = (string)o;
            }
            // This property hold the MES Operation
            o = GetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterLotId", typeof(string));
            if (o != null)
            {
                MESTaskMasterLotId = (string)o;
            }
            // This property hold the LoopNumber
            o = GetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterLoopNo", typeof(string));
            if (o != null)
            {
                MESTaskMasterLoopNo = (string)o;
            }
            // This property hold the current drawing id
            o = GetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterDrawingId", typeof(string));
            if (o != null)
            {
                MESTaskMasterDrawingId = (string)o;
            }
            // This property hold the current worksection.
            o = GetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterWorksection", typeof(string));
            if (o != null)
            {
                MESTaskMasterWorksection = (string)o;
            }
            // Product code
            o = GetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterProductcode", typeof(string));
            if (o != null)
            {
                MESTaskMasterProductcode = (string)o;
            }
            // Batchnumber
            o = GetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterBatchNumber", typeof(string));
            if (o != null)
            {
                MESTaskMasterBatchNumber = (string)o;
            }
            // Flightnumber
            o = GetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterFlightNumber", typeof(string));
            if (o != null)
            {
                MESTaskMasterFlightNumber = (string)o;
            }
            // Status
            o = GetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterStatus", typeof(string));
            if (o != null)
            {
                MESTaskMasterStatus = (string)o;
            }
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

            // Nine fields are written back; CurrentToolType and the task links are never
            // persisted.
            changed |= SetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterProcessId", typeof(string), MESTaskMasterProcessId);
            changed |= SetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterLotId", typeof(string), MESTaskMasterLotId);
            changed |= SetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterLoopNo", typeof(string), MESTaskMasterLoopNo);
            changed |= SetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterDrawingId", typeof(string), MESTaskMasterDrawingId);
            changed |= SetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterWorksection", typeof(string), MESTaskMasterWorksection);
            changed |= SetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterProductcode", typeof(string), MESTaskMasterProductcode);
            changed |= SetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterBatchNumber", typeof(string), MESTaskMasterBatchNumber);
            changed |= SetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterFlightNumber", typeof(string), MESTaskMasterFlightNumber);
            changed |= SetPropertyValue(obj, "IMESTaskMaster", "MESTaskMasterStatus", typeof(string), MESTaskMasterStatus);


            return changed;
        }

        /// <summary>
        /// This function sets the current inspection (task)
        /// </summary>
        public void SetCurrentMESTask()
        {
            // Does nothing when the tool type is empty or there are no tasks, keeping the earlier
            // CurrentMESTask; it throws if MESTasks was set to null.
            if (string.IsNullOrEmpty(CurrentToolType) || MESTasks.Count == 0)
            {
                return;
            }

            // The first task whose tool type matches exactly wins; for example, tasks "A","B","B"
            // with CurrentToolType "B" select the second one.
            var mesTask = MESTasks.FirstOrDefault(p => p.MESTaskToolType == CurrentToolType);
            if (mesTask == null)
            {
                // With no match the earlier current task is kept, not cleared.
                return;
            }

            CurrentMESTask = mesTask;
        }
        #endregion

        #region Private Function
        private void Initialize()
        {
            // Starts empty so SetCurrentMESTask can count tasks without a null check.
            MESTasks = new List<MESTask>();
        }
        #endregion
    }
}
