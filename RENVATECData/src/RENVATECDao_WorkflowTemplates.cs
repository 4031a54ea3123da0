/*
 * Reads workflow templates and, for a single template, its steps together with each step's accept
 * links, reject links and recipients, flattened into model lists. Templates come from a session
 * query by interface. Steps come from the template's SPFWorkflowWorkflowStep relationships, with
 * the step-level relations expanded on the whole step collection before the loop that maps them.
 * Child rows point back to their step through LinkedToStepUID or TemplateStepUID, so callers
 * rebuild the tree by joining on the step UID.
 */
using RENVATEC.Unity;
using RENVATECStrings;
using NLog;
using NLog.Fluent;
using NLog.Targets;
using SPF.Client.Schema;
using SPF.Client.Schema.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        /// <summary>
        /// Unlike the other readers it logs neither entry nor exit. It returns one model per
        /// ISPFWorkflowTemplate object, and an empty list when there is no session.
        /// </summary>
        public List<Models.WorkflowTemplate> GetWorkflowTemplates()
        {
            List<Models.WorkflowTemplate> retVal = new List<Models.WorkflowTemplate>();
            try
            {
                if (_spfSessionData != null)
                {
                    //  Get All the Workflow Templates
                    var templates = _spfSessionData.GetObjectsByName("*", "ISPFWorkflowTemplate");
                    templates.ExpandRelation("-SPFInterfaceDefWorkflowTemplate", string.Empty);
                    foreach (IObject entry in templates)
                    {
                        Models.WorkflowTemplate newTemplate = new Models.WorkflowTemplate();
                        newTemplate.Name = entry.Properties["Name"].ToDisplayString();
                        newTemplate.Description = entry.Properties["Description"].ToDisplayString();
                        newTemplate.UID = entry.Properties["UID"].ToDisplayString();
                        // Email notifications stay enabled (false) unless ISPFWorkflow carries
                        // SPFNoEmailIndicator.
                        if(entry.Interfaces.Contains("ISPFWorkflow") && entry.Interfaces["ISPFWorkflow"].Properties.Contains("SPFNoEmailIndicator"))
                        {
                            newTemplate.DisableEmailNotifications = entry.Interfaces["ISPFWorkflow"].Properties["SPFNoEmailIndicator"].ToBoolean();
                        }
                        else
                        {
                            newTemplate.DisableEmailNotifications = false;
                        }
                        // The template is end 2 of SPFInterfaceDefWorkflowTemplate, so its type is
                        // the end-1 UID, or an empty string when unlinked.
                        newTemplate.TemplateTypeUID = getEnd1UID(entry, "SPFInterfaceDefWorkflowTemplate");
                        retVal.Add(newTemplate);
                    }
                    return retVal;
                }

                // nothing found, return empty..
                return retVal;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns, in this order, the steps, accept links, reject links and recipients for one
        /// template. With no session, all four lists are empty.
        /// </summary>
        public Tuple<List<Models.WorkflowTemplateStep>, List<Models.WorkflowAcceptStep>, List<Models.WorkflowRejectStep>, List<Models.WorkflowRecipient>> GetWorkflowTemplateStepsByUID(string templateUid)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string nameOfClassAndMethod = String.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, type != null ? type.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(nameOfClassAndMethod);

                var stepList = new List<Models.WorkflowTemplateStep>();
                var acceptList = new List<Models.WorkflowAcceptStep>();
                var rejectList = new List<Models.WorkflowRejectStep>();
                var recipientList = new List<Models.WorkflowRecipient>(); 

                // get the work steps associated with this template UID
                if (_spfSessionData != null)
                {
                    // GetObjectByUID throws when the template UID resolves to nothing, so an
                    // unknown template ends in an exception, not empty lists.
                    var templateRel = GetObjectByUID(templateUid);
                    // The template is end 1 of SPFWorkflowWorkflowStep, so its steps are the end-2
                    // objects taken on the next line.
                    var wfStepRel = templateRel.GetEnd1Relationships().GetRels("SPFWorkflowWorkflowStep", ExpandRelationSource.Both, true); ;
                    var wfStep = wfStepRel.GetEnd2s();
                    wfStep.ExpandRelation("+SPFWorkflowStepStepDef", string.Empty);
                    wfStep.ExpandRelation("+SPFWorkflowStepSuccessStatus", string.Empty);
                    wfStep.ExpandRelation("+SPFWorkflowStepFailureStatus", string.Empty);
                    wfStep.ExpandRelation("+SPFTemplateWorkflowStepWorkflowStepChkLst", string.Empty);
                    wfStep.ExpandRelation("+SPFWorkflowStepSuccessStep", string.Empty);
                    wfStep.ExpandRelation("+SPFWorkflowStepFailureStep", string.Empty);
                    // The recipient objects returned by this expansion are expanded once more so
                    // their receipt reasons are also loaded before the loop.
                    var recipients = wfStep.ExpandRelation("+SPFWorkflowStepStepRecipient", string.Empty);
                    recipients.ExpandRelation("+SPFRecipientRFR", string.Empty);
                    // StepOrder is a 1-based count in the order the collection enumerates the
                    // steps, with no sorting: three steps get 1, 2 and 3.
                    var stepIdx = 1;
                    foreach (IObject entry in wfStep)
                    {
                        // The template UID is read from the step's own relationship rather than
                        // copied from templateUid.
                        var templateUid2 = getEnd1UID(entry, "SPFWorkflowWorkflowStep");
                        Models.WorkflowTemplateStep newWorkflowStep = new Models.WorkflowTemplateStep();
                        newWorkflowStep.Name = entry.IObject.Name;
                        newWorkflowStep.Description = entry.IObject.Description;
                        newWorkflowStep.UID = entry.IObject.UID;
                        newWorkflowStep.StepOrder = stepIdx++;
                        // With no SPFStepDuration property, Duration keeps the model's default
                        // value.
                        if (entry.IObject.Interfaces.Contains("ISPFWorkflowStep") && entry.IObject.Interfaces["ISPFWorkflowStep"].Properties.Contains("SPFStepDuration"))
                        {
                            newWorkflowStep.Duration = entry.IObject.Interfaces["ISPFWorkflowStep"].Properties["SPFStepDuration"].ToInteger();
                        }
                        newWorkflowStep.TemplateUID = templateUid2;
                        newWorkflowStep.StepDefinitionUID = getEnd2UID(entry, "SPFWorkflowStepStepDef");
                        newWorkflowStep.AcceptStatusUID = getEnd2UID(entry, "SPFWorkflowStepSuccessStatus");
                        newWorkflowStep.RejectStatusUID = getEnd2UID(entry, "SPFWorkflowStepFailureStatus");
                        newWorkflowStep.ChecklistUID = getEnd2UID(entry, "SPFTemplateWorkflowStepWorkflowStepChkLst");
                        var tmpRel = GetEnd2ObjRels(entry, "SPFWorkflowStepSuccessStep");
                        foreach (var acceptStep in tmpRel)
                        {
                            Models.WorkflowAcceptStep wfAcceptStep = new Models.WorkflowAcceptStep();
                            // Accept and reject rows get a new GUID on every call, so their UIDs
                            // are not stable across calls; the linked step's UID and name identify
                            // the target.
                            wfAcceptStep.UID = Guid.NewGuid().ToString();
                            wfAcceptStep.AcceptStepUID = acceptStep.IObject.UID;
                            wfAcceptStep.AcceptStepName = acceptStep.IObject.Name;
                            wfAcceptStep.LinkedToStepUID = newWorkflowStep.UID;
                            acceptList.Add(wfAcceptStep);
                        }
                        tmpRel = GetEnd2ObjRels(entry, "SPFWorkflowStepFailureStep");
                        foreach (var rejectStep in tmpRel)
                        {
                            Models.WorkflowRejectStep wfRejectStep = new Models.WorkflowRejectStep();
                            wfRejectStep.UID = Guid.NewGuid().ToString();
                            wfRejectStep.RejectStepUID = rejectStep.IObject.UID;
                            wfRejectStep.RejectStepName = rejectStep.IObject.Name;
                            wfRejectStep.LinkedToStepUID = newWorkflowStep.UID;
                            rejectList.Add(wfRejectStep);
                        }
                        // Recipients are mapped as in GetWorkflowRecipients, except that
                        // TemplateStepUID is set directly to the current step's UID.
                        tmpRel = GetEnd2ObjRels(entry, "SPFWorkflowStepStepRecipient");
                        foreach (var recipient in tmpRel)
                        {
                            var stepRecipient = recipient.IObject;
                            Models.WorkflowRecipient newRecipient = new Models.WorkflowRecipient();
                            newRecipient.Name = stepRecipient.Properties["Name"].ToDisplayString();
                            newRecipient.UID = stepRecipient.Properties["UID"].ToDisplayString();
                            newRecipient.TemplateStepUID = entry.IObject.UID;
                            newRecipient.ReasonForReceiptUID = getEnd2UID(stepRecipient, "SPFRecipientRFR");
                            if (stepRecipient.Interfaces.Contains("ISPFWorkflowStepRecipient") && stepRecipient.Interfaces["ISPFWorkflowStepRecipient"].Properties.Contains("SPFWFSRActionInBox"))
                            {
                                newRecipient.IsResponseRequired = stepRecipient.Interfaces["ISPFWorkflowStepRecipient"].Properties["SPFWFSRActionInBox"].ToBoolean();
                            }
                            else
                            {
                                newRecipient.IsResponseRequired = false;
                            }
                            bool nameFound = false;
                            var user = GetEnd2ObjRel(stepRecipient, "SPFRecipientUser");
                            if (user != null)
                            {
                                newRecipient.Name = user.IObject.Name;
                                newRecipient.SpfUserUID = user.IObject.UID;
                                nameFound = true;
                            }
                            if (!nameFound)
                            {
                                var role = GetEnd2ObjRel(stepRecipient, "SPFRecipientRole");
                                if (role != null)
                                {
                                    newRecipient.Name = role.IObject.Name;
                                    newRecipient.SpfUserUID = role.IObject.UID;
                                }
                            }
                            recipientList.Add(newRecipient);
                        }
                        // The step is added after its child rows, but list positions carry no
                        // link; StepOrder and the step UID do.
                        stepList.Add(newWorkflowStep);
                    }
                }
                logger.LogExit(nameOfClassAndMethod);
                return new Tuple<List<Models.WorkflowTemplateStep>, List<Models.WorkflowAcceptStep>, List<Models.WorkflowRejectStep>, List<Models.WorkflowRecipient>>(stepList, acceptList, rejectList, recipientList);
            }
            catch (Exception)
            {
                logger.LogExit(nameOfClassAndMethod);
                throw;
            }
        }
    }
}
