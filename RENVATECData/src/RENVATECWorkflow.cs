/*
 * Represents a workflow instance on an object, with its steps and the step now in progress.
 * Status, current target date and user name are derived from CurrentRENVATECWorkflowStep on each
 * read rather than stored. CopyFrom loads only the on-hold flag, termination date and creation
 * user from an SPF IObject. The step list starts empty from Initialize and, like the current step,
 * is filled by neither copy method.
 */
using System;
using System.Collections.Generic;
using System.Collections;

using RENVATEC.Data;
using RENVATEC.Unity;

using SPF.Client;
using SPF.Client.Schema;
using SPF.Client.Schema.Basic;
using SPF.Client.Schema.Schema.NST;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Enumeration;

namespace RENVATEC.Data
{
    public class RENVATECWorkflow : RENVATECModel
    {
        #region Data Encapsulation
        public string RENVATECWorkflowObjectName
        {
            get;
            set;
        }
        public string RENVATECWorkflowObjectType
        {
            get;
            set;
        }
        public string RENVATECWorkflowObjectUid
        {
            get;
            set;
        }
        public string CreationUser
        {
            get;
            set;
        }
        public bool IsPaused
        {
            get;
            set;
        }
        public DateTime TerminationDate
        {
            get;
            set;
        }
        public RENVATECWorkflowStep CurrentRENVATECWorkflowStep 
        { 
            get; 
            set; 
        }
        public virtual IList<RENVATECWorkflowStep> RENVATECWorkflowSteps
        {
            get;
            set;
        }
        // The expended Properties
        public WorkflowStatus RENVATECWorkflowStatus
        {
            // The checks run in order. No current step gives Completed before IsPaused is
            // consulted, so a paused workflow with no current step still reports Completed. After
            // that, a pause gives Paused whatever the step status.
            get 
            {
                if (CurrentRENVATECWorkflowStep == null)
                {
                    return WorkflowStatus.Completed;
                }
                if (IsPaused)
                {
                    return WorkflowStatus.Paused;
                }
                // Only a step in status RS counts as running; any other status yields Completed.
                // DateTime.Compare looks at ticks alone and ignores Kind, so StepTargetDate must
                // be UTC. With a target of 10:00 and UtcNow at 10:05 the result is positive and
                // the workflow is Overdue, while at exactly 10:00 it is still InProgress.
                if (CurrentRENVATECWorkflowStep.RENVATECWorkflowStepStatus == WorkflowStepStatus.RS)
                {
                    if (DateTime.Compare(DateTime.UtcNow, CurrentRENVATECWorkflowStep.StepTargetDate) > 0)
                    {
                        return WorkflowStatus.Overdue;
                    }
                    return WorkflowStatus.InProgress;
                }
                return WorkflowStatus.Completed;
            }
        }
        public DateTime CurrentStepTargetDate
        {
            get
            {
                // With no current step this returns DateTime.MinValue as an empty marker, so
                // callers can test for that value.
                if (CurrentRENVATECWorkflowStep != null)
                {
                    return CurrentRENVATECWorkflowStep.StepTargetDate;
                }
                return DateTime.MinValue;
            }
        }
        public string RENVATECWorkflowUserName
        {
            get 
            {
                // Returns an empty string, not null, when there is no current step.
                if (CurrentRENVATECWorkflowStep == null)
                {
                    return "";
                }
                return CurrentRENVATECWorkflowStep.RENVATECWorkflowStepUserName;
            }
        }
        #endregion

        #region Constructors
        public RENVATECWorkflow()
            : base()
        {
            this.Initialize();
        }

        public RENVATECWorkflow(string strUID)
            : base(strUID)
        {
            this.Initialize();
        }

        public RENVATECWorkflow(IObject obj)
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

            // Only the on-hold indicator is read by property name; a null result leaves IsPaused
            // as it was.
            o = GetPropertyValue(obj, "ISPFObjectWorkflow", "SPFWorkflowOnHoldInd", typeof(bool));
            if (o != null)
            {
                IsPaused = (bool)o;
            }

            // These two come straight from the IObject members, so they are overwritten on every
            // call.
            TerminationDate = obj.TerminationDate.ServerDate;
            CreationUser = obj.CreationUser;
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

            return changed;
        }
        #endregion

        #region Private Function
        private void Initialize()
        {
            RENVATECWorkflowSteps = new List<RENVATECWorkflowStep>();
        } 
        #endregion
    }
}
