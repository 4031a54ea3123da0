/*
 * Holds one step of a workflow: its status, dates, duration, messages, a comment-required flag and
 * assigned user names. CopyFrom fills most of these from an SPF IObject, mixing reads from the
 * ISPFObjectWorkflowStep and ISPFWorkflowStep interfaces. CopyTo writes back only the target date
 * and the comment-required flag. RENVATECWorkflow derives its own status from StepTargetDate and
 * the step status, and reads RENVATECWorkflowStepUserName for its user name. Neither copy method
 * sets the user name, the workflow and source object names and description, or AssignedUserNames.
 */
using System;
using System.Collections.Generic;

using SPF.Client;
using SPF.Client.Schema;
using SPF.Client.Schema.Basic;
using SPF.Client.Schema.Schema.NST;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Enumeration;

namespace RENVATEC.Data
{
    public class RENVATECWorkflowStep : RENVATECModel
    {
        #region Data encapsulation
        public string RENVATECWorkflowStepUserName 
        { 
            get;
            set;
        }
        public DateTime LastUpdatedDate
        {
            get;
            set;
        }
        public DateTime SPFStepStartDate
        {
            get;
            set;
        }
        public DateTime SPFStepCompletedDate
        {
            get;
            set;
        }
        public DateTime StepTargetDate
        {
            get;
            set;
        }
        public WorkflowStepStatus RENVATECWorkflowStepStatus
        {
            get;
            set;
        }
        public string Duration
        {
            get;
            set;
        }
        public string WorkflowName
        {
            get;
            set;
        }
        public string WorkflowDescription
        {
            get;
            set;
        }
        public string SourceObjectType
        {
            get;
            set;
        }
        public string SourceObjectName
        {
            get;
            set;
        }
        public string PreviousStepMessage
        {
            get;
            set;
        }
        public bool StepCommentRequired
        {
            get;
            set;
        }
        public virtual List<string> AssignedUserNames
        {
            get;
            set;
        }
        #endregion

        #region Constructors
        public RENVATECWorkflowStep()
            : base()
        {
            this.Initialize();
        }

        public RENVATECWorkflowStep(string strUID)
            : base(strUID)
        {
            this.Initialize();
        }

        public RENVATECWorkflowStep(IObject obj)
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

            o = GetPropertyValue(obj, "ISPFObjectWorkflowStep", "SPFStepStatus", typeof(string));
            // When the read returns null the status keeps its previous value, which on a fresh
            // instance is the enum's zero value.
            if (o != null)
            {
                string strStatus = (string)o;
                // Enum.IsDefined with a string matches member names exactly and is case-sensitive,
                // so it decides the outcome even though Enum.Parse is told to ignore case. "RS"
                // parses to RS, while "rs" or a numeric string such as "1" fails the check and
                // becomes NR.
                if (Enum.IsDefined(typeof(WorkflowStepStatus), strStatus) == true)
                {
                    RENVATECWorkflowStepStatus = (WorkflowStepStatus)Enum.Parse(typeof(WorkflowStepStatus), strStatus, true);
                }
                else
                {
                    RENVATECWorkflowStepStatus = WorkflowStepStatus.NR;
                }
            }

            // Duration stays a raw string and is not parsed here. This read and the
            // comment-required read go through ISPFWorkflowStep rather than
            // ISPFObjectWorkflowStep.
            o = GetPropertyValue(obj, "ISPFWorkflowStep", "SPFStepDuration", typeof(string));
            if (o != null)
            {
                Duration = (string)o;
            }

            // The target date drives the Overdue test in RENVATECWorkflow, which compares it with UTC
            // now.
            o = GetPropertyValue(obj, "ISPFObjectWorkflowStep", "SPFStepTargetDate", typeof(DateTime));
            if (o != null)
            {
                StepTargetDate = (DateTime)o;
            }

            o = GetPropertyValue(obj, "ISPFObjectWorkflowStep", "SPFStepMsgFromPreviousStep", typeof(string));
            if (o != null)
            {
                PreviousStepMessage = (string)o;
            }

            o = GetPropertyValue(obj, "ISPFWorkflowStep", "SPFStepCommentRequired", typeof(bool));
            if (o != null)
            {
                StepCommentRequired = (bool)o;
            }

            // The start and completed dates are value types, so a null read leaves them at their
            // prior value, which is DateTime.MinValue on a fresh instance.
            o = GetPropertyValue(obj, "ISPFObjectWorkflowStep", "SPFStepStartDate", typeof(DateTime));
            if (o != null)
            {
                SPFStepStartDate = (DateTime)o;
            }

            o = GetPropertyValue(obj, "ISPFObjectWorkflowStep", "SPFStepCompletedDate", typeof(DateTime));
            if (o != null)
            {
                SPFStepCompletedDate = (DateTime)o;
            }

            // This is read directly from the object, so it is overwritten on every call.
            LastUpdatedDate = obj.LastUpdatedDate.ServerDate;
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

            // |= keeps both writes running after the first change. The result is true if the base
            // or either write reported a change.
            changed |= SetPropertyValue(obj, "ISPFObjectWorkflowStep", "SPFStepTargetDate", typeof(DateTime), StepTargetDate);
            changed |= SetPropertyValue(obj, "ISPFWorkflowStep", "SPFStepCommentRequired", typeof(bool), StepCommentRequired);

            return changed;
        }
        #endregion

        #region Private Function
        private void Initialize()
        {
            // Starts empty so callers can add names without a null check; CopyFrom does not fill
            // it.
            AssignedUserNames = new List<string>();
        } 
        #endregion
    }
}
