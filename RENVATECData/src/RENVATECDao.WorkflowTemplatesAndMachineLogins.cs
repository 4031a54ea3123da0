/*
 * Persists workflow templates and machine-login data through an SPF session and reads them back.
 * Each write method builds one ContainerObjectDictionary from _spfSessionData, adds created or
 * loaded objects and relationships to it, and commits once at the end, so a failure before the
 * commit saves nothing from that call. Template saving and updating send steps through
 * manageTemplateStep first and keep each resulting object paired with its client-side UID in a
 * TemplateStepData list. Accept edges, reject edges and recipients look up that list to find their
 * step objects, so the steps must be handled before them. The linked-in and login-record members
 * map model objects to SPF objects and relationships, and Save on a login record also stores it in
 * the shared _loginRecord field.
 */
using RENVATEC.Data.Models;
using RENVATECStrings;
using RENVATECStrings.Properties;
using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Exceptions;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Type;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Web;
namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        /// <summary>
        /// Creates a new workflow template with its steps, step transitions and recipients, and
        /// commits them together. Every UID used by acceptSteps, rejectSteps and recipients is
        /// matched against the UIDs of templateSteps, not against stored objects, so each
        /// referenced step must be in the same call. When the commit returns an object, its UID is
        /// written back into template.UID.
        /// </summary>
        public void Save(WorkflowTemplate template, List<WorkflowTemplateStep> templateSteps, List<WorkflowAcceptStep> acceptSteps, List<WorkflowRejectStep> rejectSteps, List<WorkflowRecipient> recipients)
        {
            // Builds the logging name from the declaring type and method through the resource
            // format string; if ReflectedType is null, an empty type name is used.
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (type != null) ? type.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(methodName);
                ContainerObjectDictionary containerObjectDictionary = new ContainerObjectDictionary(ref _spfSessionData);
                // A workflow is created as an SPFWorkflow object and is then made a template by
                // adding the ISPFWorkflowTemplate interface.
                IObject iObject = CreateObject("SPFWorkflow", template.Name, template.Description);
                if (iObject == null)
                {
                    logger.LogError("[LOG INFO RETURN] Could not create SPF Object for WorkflowTemplate.", null);
                    logger.LogExit(methodName);
                    throw new Exception("Unable to create new WorkflowTemplate Object.");
                }
                // Sets the workflow's no-email flag directly from DisableEmailNotifications.
                iObject.Interfaces["ISPFWorkflow"].Properties["SPFNoEmailIndicator"].SetValue(template.DisableEmailNotifications);
                iObject.AddInterface("ISPFWorkflowTemplate");
                containerObjectDictionary.Add(iObject);
                // Links the workflow to the template type given by TemplateTypeUID.
                createRelationship(containerObjectDictionary, "SPFInterfaceDefWorkflowTemplate", 1, iObject, template.TemplateTypeUID);
                // Pairs each incoming step UID with the SPF object created for it, so the later
                // loops can turn client-side step UIDs into objects before anything is committed.
                List<TemplateStepData> list = new List<TemplateStepData>();
                foreach (WorkflowTemplateStep item in templateSteps)
                {
                    IObject item2 = manageTemplateStep("add", iObject, item, containerObjectDictionary);
                    TemplateStepData item3 = new TemplateStepData(item.UID, item2);
                    list.Add(item3);
                }
                foreach (WorkflowAcceptStep acceptStep in acceptSteps)
                {
                    // Both ends of a transition come from the step list: the step it leaves from
                    // (LinkedToStepUID) and the step it goes to (AcceptStepUID), joined by a
                    // success-step relationship.
                    IObject spfObject = list.Find((TemplateStepData x) => x.Name == acceptStep.LinkedToStepUID).spfObject;
                    IObject spfObject2 = list.Find((TemplateStepData x) => x.Name == acceptStep.AcceptStepUID).spfObject;
                    createRelationship(containerObjectDictionary, "SPFWorkflowStepSuccessStep", 2, spfObject, spfObject2);
                }
                foreach (WorkflowRejectStep rejectStep in rejectSteps)
                {
                    // Reject transitions use the same lookup as accept transitions but join the
                    // two steps with a failure-step relationship.
                    IObject spfObject3 = list.Find((TemplateStepData x) => x.Name == rejectStep.LinkedToStepUID).spfObject;
                    IObject spfObject4 = list.Find((TemplateStepData x) => x.Name == rejectStep.RejectStepUID).spfObject;
                    createRelationship(containerObjectDictionary, "SPFWorkflowStepFailureStep", 2, spfObject3, spfObject4);
                }
                // Every new template gets a reassign-to-user link to the abstract user named
                // "Submitter", looked up by name in the session.
                IObject iObject2 = _spfSessionData.GetObjectByName("Submitter", "ISPFAbstractUser");
                createRelationship(containerObjectDictionary, "SPFWorkflowReassignToUser", 2, iObject, iObject2.UID);
                foreach (WorkflowRecipient recipient in recipients)
                {
                    // Recipients attach to steps from this call only, found by their
                    // TemplateStepUID.
                    IObject spfObject5 = list.Find((TemplateStepData x) => x.Name == recipient.TemplateStepUID).spfObject;
                    addRecipient(spfObject5, recipient, containerObjectDictionary);
                }
                // Sends everything collected in the container in a single commit, with
                // "SPFWorkflow" as the class passed to CommitChanges.
                IObject iObject3 = CommitChanges(containerObjectDictionary, "SPFWorkflow");
                if (iObject3 != null)
                {
                    template.UID = iObject3.UID;
                }
                logger.LogExit(methodName);
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Applies a set of edits to an existing template: header fields, added, changed and
        /// removed steps, added and removed transitions, and added, changed and removed recipients,
        /// all in one commit. template may be null; the template object is then loaded from the
        /// TemplateUID of the first added or changed step. New steps can be referenced by their
        /// temporary UIDs (those starting with "new") in transitions and recipients from this call.
        /// </summary>
        public void Update(WorkflowTemplate template, List<WorkflowTemplateStep> addTemplateSteps, List<WorkflowTemplateStep> updateTemplateSteps, List<WorkflowTemplateStep> deleteTemplateSteps, List<WorkflowAcceptStep> addAcceptSteps, List<WorkflowRejectStep> addRejectSteps, List<WorkflowAcceptStep> deleteAcceptSteps, List<WorkflowRejectStep> deleteRejectSteps, List<WorkflowRecipient> addRecipients, List<WorkflowRecipient> updateRecipients, List<WorkflowRecipient> deleteRecipients)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (type != null) ? type.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(methodName);
                ContainerObjectDictionary containerObjectDictionary = new ContainerObjectDictionary(ref _spfSessionData);
                IObject iObject;
                // With no template given, header fields are left as they are and iObject stays
                // null until a step brings its own TemplateUID.
                if (template != null)
                {
                    iObject = GetObjectByUID(template.UID);
                    iObject.Description = template.Description;
                    iObject.Interfaces["ISPFWorkflow"].Properties["SPFNoEmailIndicator"].SetValue(template.DisableEmailNotifications);
                    containerObjectDictionary.Add(iObject);
                    // Uses updateRelationship rather than createRelationship so an existing
                    // template-type link is replaced.
                    updateRelationship(containerObjectDictionary, "SPFInterfaceDefWorkflowTemplate", 1, iObject, template.TemplateTypeUID);
                }
                else
                {
                    iObject = null;
                }
                // Holds the objects for added and changed steps, keyed by their incoming UID;
                // getStepObject only searches it for UIDs that start with "new".
                List<TemplateStepData> list = new List<TemplateStepData>();
                foreach (WorkflowTemplateStep addTemplateStep in addTemplateSteps)
                {
                    if (iObject == null)
                    {
                        // The first step in either loop loads the template object and adds it to
                        // the container; later steps reuse it and assume it is the same template.
                        iObject = GetObjectByUID(addTemplateStep.TemplateUID);
                        containerObjectDictionary.Add(iObject);
                    }
                    IObject item = manageTemplateStep("add", iObject, addTemplateStep, containerObjectDictionary);
                    TemplateStepData item2 = new TemplateStepData(addTemplateStep.UID, item);
                    list.Add(item2);
                }
                foreach (WorkflowTemplateStep updateTemplateStep in updateTemplateSteps)
                {
                    if (iObject == null)
                    {
                        iObject = GetObjectByUID(updateTemplateStep.TemplateUID);
                        containerObjectDictionary.Add(iObject);
                    }
                    IObject item3 = manageTemplateStep("update", iObject, updateTemplateStep, containerObjectDictionary);
                    TemplateStepData item4 = new TemplateStepData(updateTemplateStep.UID, item3);
                    list.Add(item4);
                }
                // Removed steps are loaded by their stored UID and deleted from the model with the
                // "Terminated" option.
                foreach (WorkflowTemplateStep deleteTemplateStep in deleteTemplateSteps)
                {
                    IObject objectByUID = GetObjectByUID(deleteTemplateStep.UID);
                    DeleteModel(containerObjectDictionary, objectByUID, "Terminated");
                }
                foreach (WorkflowAcceptStep addAcceptStep in addAcceptSteps)
                {
                    // Each end may be a new step from this call or a stored step; getStepObject
                    // resolves either kind.
                    IObject stepObject = getStepObject(addAcceptStep.LinkedToStepUID, list);
                    IObject stepObject2 = getStepObject(addAcceptStep.AcceptStepUID, list);
                    createRelationship(containerObjectDictionary, "SPFWorkflowStepSuccessStep", 2, stepObject, stepObject2);
                }
                foreach (WorkflowRejectStep addRejectStep in addRejectSteps)
                {
                    IObject stepObject3 = getStepObject(addRejectStep.LinkedToStepUID, list);
                    IObject stepObject4 = getStepObject(addRejectStep.RejectStepUID, list);
                    createRelationship(containerObjectDictionary, "SPFWorkflowStepFailureStep", 2, stepObject3, stepObject4);
                }
                // Removing a transition loads both stored steps by UID and deletes the success
                // relationship from LinkedToStepUID to AcceptStepUID, in the same direction it was
                // created.
                foreach (WorkflowAcceptStep deleteAcceptStep in deleteAcceptSteps)
                {
                    IObject objectByUID2 = GetObjectByUID(deleteAcceptStep.AcceptStepUID);
                    IObject objectByUID3 = GetObjectByUID(deleteAcceptStep.LinkedToStepUID);
                    DeleteRelationship(containerObjectDictionary, "SPFWorkflowStepSuccessStep", objectByUID3, objectByUID2, "Terminated");
                }
                foreach (WorkflowRejectStep deleteRejectStep in deleteRejectSteps)
                {
                    IObject objectByUID4 = GetObjectByUID(deleteRejectStep.RejectStepUID);
                    IObject objectByUID5 = GetObjectByUID(deleteRejectStep.LinkedToStepUID);
                    DeleteRelationship(containerObjectDictionary, "SPFWorkflowStepFailureStep", objectByUID5, objectByUID4, "Terminated");
                }
                // The method name is qualified with this. because the loop variable has the same
                // name as the addRecipient method.
                foreach (WorkflowRecipient addRecipient in addRecipients)
                {
                    IObject stepObject5 = getStepObject(addRecipient.TemplateStepUID, list);
                    this.addRecipient(stepObject5, addRecipient, containerObjectDictionary);
                }
                foreach (WorkflowRecipient updateRecipient in updateRecipients)
                {
                    // Only the response-required flag of a recipient can change here; see
                    // updateRecipient.
                    this.updateRecipient(updateRecipient, containerObjectDictionary);
                }
                foreach (WorkflowRecipient deleteRecipient in deleteRecipients)
                {
                    IObject objectByUID6 = GetObjectByUID(deleteRecipient.UID);
                    // Before the recipient is deleted, its step-to-recipient relationship, when
                    // the lookup finds one, is invalidated so the link goes with the recipient.
                    if (objectByUID6.GetEnd1Relationships().GetRel("SPFWorkflowStepStepRecipient", ExpandRelationSource.Source) != null)
                    {
                        objectByUID6.GetEnd1Relationships().GetRel("SPFWorkflowStepStepRecipient", ExpandRelationSource.Source).IObject.InValidate();
                    }
                    DeleteModel(containerObjectDictionary, objectByUID6, "Terminated");
                }
                // The committed object is not read back here, because an update does not assign
                // new UIDs to the template.
                CommitChanges(containerObjectDictionary, "SPFWorkflow");
                logger.LogExit(methodName);
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Creates a recipient under a template step and links it to a reason for receipt and to a
        /// user or role. The recipient's name joins the recipient name and the reason UID with an
        /// underscore, so "Reviewer" with reason "R1" becomes "Reviewer_R1". The new object only
        /// enters the caller's container; the caller commits.
        /// </summary>
        private void addRecipient(IObject templateStepObject, WorkflowRecipient recipient, ContainerObjectDictionary spfContainer)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (type != null) ? type.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(methodName);
                IObject iObject = CreateObject("SPFWorkflowStepRecipient", recipient.Name + "_" + recipient.ReasonForReceiptUID, recipient.Description);
                // SPFWFSRActionInBox holds IsResponseRequired, the same property that
                // updateRecipient later changes.
                iObject.Interfaces["ISPFWorkflowStepRecipient"].Properties["SPFWFSRActionInBox"].SetValue(recipient.IsResponseRequired);
                spfContainer.Add(iObject);
                // The step is the first end and the recipient the second, matching the
                // relationship that the recipient-delete path in Update looks up from the
                // recipient.
                createRelationship(spfContainer, "SPFWorkflowStepStepRecipient", 2, templateStepObject, iObject);
                createRelationship(spfContainer, "SPFRecipientRFR", 2, iObject, recipient.ReasonForReceiptUID);
                // SpfUserUID can point to a login user or a role; the class definition of the
                // loaded object decides which relationship is used.
                IObject objectByUID = GetObjectByUID(recipient.SpfUserUID);
                if (objectByUID != null && objectByUID.IObject.ClassDefinitionUID.Equals("SPFLoginUser"))
                {
                    createRelationship(spfContainer, "SPFRecipientUser", 2, iObject, recipient.SpfUserUID);
                }
                else
                {
                    // Any object that is not an SPFLoginUser, including a UID that loads nothing,
                    // is linked as a role.
                    createRelationship(spfContainer, "SPFRecipientRole", 2, iObject, recipient.SpfUserUID);
                }
                logger.LogExit(methodName);
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Loads the recipient by UID, sets only its response-required flag and adds it to the
        /// caller's container; its name, reason and user or role links are left as they are.
        /// </summary>
        private void updateRecipient(WorkflowRecipient recipient, ContainerObjectDictionary spfContainer)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (type != null) ? type.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(methodName);
                IObject objectByUID = GetObjectByUID(recipient.UID);
                objectByUID.Interfaces["ISPFWorkflowStepRecipient"].Properties["SPFWFSRActionInBox"].SetValue(recipient.IsResponseRequired);
                spfContainer.Add(objectByUID);
                logger.LogExit(methodName);
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Deletes a whole template with the "Terminated" option and commits straight away. A
        /// template whose UID finds no object is logged as an error and the method returns without
        /// throwing.
        /// </summary>
        public void Delete(WorkflowTemplate template)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (type != null) ? type.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(methodName);
                ContainerObjectDictionary containerObjectDictionary = new ContainerObjectDictionary(ref _spfSessionData);
                IObject objectByUID = GetObjectByUID(template.UID);
                if (objectByUID == null)
                {
                    logger.LogError("Could not find SPF Object for WorkflowTemplate.", null);
                    logger.LogExit(methodName);
                }
                else
                {
                    DeleteModel(containerObjectDictionary, objectByUID, "Terminated");
                    // Commits the container directly, since no committed object is needed
                    // afterwards.
                    containerObjectDictionary.Commit();
                    logger.LogExit(methodName);
                }
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Creates a step when action is "add" and otherwise loads the existing step by UID, then
        /// applies its description, duration, related definitions, statuses and order. The step
        /// object is returned so callers can register it under the incoming step UID. Every change
        /// goes into spfContainer; nothing is committed here.
        /// </summary>
        private IObject manageTemplateStep(string action, IObject templateObject, WorkflowTemplateStep templateStep, ContainerObjectDictionary spfContainer)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (type != null) ? type.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(methodName);
                IObject iObject;
                if (action.Equals("add"))
                {
                    iObject = CreateObject("SPFWorkflowStep", templateStep.Name, templateStep.Description);
                    iObject.AddInterface("ISPFWorkflowTemplateStep");
                }
                else
                {
                    iObject = GetObjectByUID(templateStep.UID);
                }
                // Covers both a failed create and a UID that loads nothing; the method throws
                // instead of returning null.
                if (iObject == null)
                {
                    logger.LogError("[LOG INFO RETURN] Could not create/find SPF Object for WorkflowTemplateStep.", null);
                    logger.LogExit(methodName);
                    throw new Exception("Step Object is null.");
                }
                iObject.Description = templateStep.Description;
                iObject.Interfaces["ISPFWorkflowStep"].Properties["SPFStepDuration"].SetValue(templateStep.Duration);
                spfContainer.Add(iObject);
                // updateRelationship is used for all four links so they work for new steps and
                // also replace the targets of existing ones.
                updateRelationship(spfContainer, "SPFWorkflowStepStepDef", 2, iObject, templateStep.StepDefinitionUID);
                updateRelationship(spfContainer, "SPFTemplateWorkflowStepWorkflowStepChkLst", 2, iObject, templateStep.ChecklistUID);
                updateRelationship(spfContainer, "SPFWorkflowStepSuccessStatus", 2, iObject, templateStep.AcceptStatusUID);
                updateRelationship(spfContainer, "SPFWorkflowStepFailureStatus", 2, iObject, templateStep.RejectStatusUID);
                // Only one step per template carries the first-step link, and StepOrder decides
                // which one.
                IObjectRel end1ObjRel = GetEnd1ObjRel(iObject, "SPFWorkflowFirstStep");
                // A step that has the link but no longer has order 1 loses it; a step moved from
                // order 1 to order 3 gets a delete instruction here.
                if (end1ObjRel != null && templateStep.StepOrder != 1)
                {
                    spfContainer.CreateDeleteInstruction(end1ObjRel.IRel, "Deleted");
                }
                // A step with order 1 gets the link when it is new or does not have one yet, so a
                // step already first is not linked twice, and a step moved from 2 to 1 receives
                // it. Its order value is always 1.
                if (templateStep.StepOrder == 1 && (action.Equals("add") || end1ObjRel == null))
                {
                    IRel iRel = AddEnd2Relationship("SPFWorkflowFirstStep", templateObject, iObject);
                    iRel.OrderValue = 1;
                    spfContainer.Add(iRel.IObject);
                }
                // New steps get a template-to-step relationship ordered by StepOrder; existing
                // steps keep their relationship and only have its OrderValue changed.
                if (action.Equals("add"))
                {
                    IRel iRel2 = AddEnd2Relationship("SPFWorkflowWorkflowStep", templateObject, iObject);
                    iRel2.OrderValue = templateStep.StepOrder;
                    spfContainer.Add(iRel2.IObject);
                }
                else
                {
                    IObjectRel end1ObjRel2 = GetEnd1ObjRel(iObject, "SPFWorkflowWorkflowStep");
                    end1ObjRel2.IRel.OrderValue = templateStep.StepOrder;
                    spfContainer.Add(end1ObjRel2.IRel.IObject);
                }
                logger.LogExit(methodName);
                return iObject;
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Turns a step UID into its step object. UIDs that start with "new" refer to steps created
        /// in the current call and are found in templateStepDataList by name; any other UID is
        /// loaded from the session. For example, "new2" gives the object that manageTemplateStep
        /// made for the step sent in with UID "new2". A result of null throws, with the UID in the
        /// message.
        /// </summary>
        private IObject getStepObject(string stepObjectUID, List<TemplateStepData> templateStepDataList)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (type != null) ? type.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(methodName);
                IObject result;
                if (stepObjectUID.StartsWith("new"))
                {
                    result = templateStepDataList.Find((TemplateStepData x) => x.Name == stepObjectUID).spfObject;
                }
                else
                {
                    result = GetObjectByUID(stepObjectUID);
                }
                if (result == null)
                {
                    throw new Exception("Unable to find Step Object with UID: " + stepObjectUID);
                }
                return result;
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Creates a linked-in object from the model and links it to its machine, program and user,
        /// skipping any of these that is not set. If CreateNewObject returns null, nothing is saved
        /// and no error is raised. After the commit, the model is refreshed from the committed
        /// object.
        /// </summary>
        public void Save(RENVATECLinkedIn renvatecModel)
        {
            try
            {
                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref _spfSessionData);
                IObject iObject = CreateNewObject(spfContainer, renvatecModel);
                if (iObject == null)
                {
                    return;
                }
                renvatecModel.CopyTo(iObject);
                if (renvatecModel.RENVATECMachine != null)
                {
                    CreateRelationship(spfContainer, "RENVATECLinkedInMachine", iObject, GetObjectByRENVATECModel(renvatecModel.RENVATECMachine));
                }
                if (renvatecModel.RENVATECProgram != null)
                {
                    CreateRelationship(spfContainer, "RENVATECLinkedInProgram", iObject, GetObjectByRENVATECModel(renvatecModel.RENVATECProgram));
                }
                if (renvatecModel.RENVATECUser != null)
                {
                    CreateRelationship(spfContainer, "RENVATECLinkedInUser", iObject, GetObjectByRENVATECModel(renvatecModel.RENVATECUser));
                }
                IObject iObject2 = CommitChanges(spfContainer, GetClassName(renvatecModel));
                if (iObject2 != null)
                {
                    renvatecModel.UpdateAfterSave(iObject2);
                }
            }
            catch (Exception ex)
            {
                // Failures are passed to ThrowException instead of being rethrown here.
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Writes the model's properties to the stored object and replaces its program link;
        /// machine and user links are not changed. A model whose UID finds no object is skipped
        /// without an error.
        /// </summary>
        public void Update(RENVATECLinkedIn linkedIn)
        {
            try
            {
                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref _spfSessionData);
                IObject objectByModelUID = GetObjectByModelUID(linkedIn, false);
                if (objectByModelUID == null)
                {
                    return;
                }
                UpdateProperties(spfContainer, linkedIn, objectByModelUID);
                // Removes every existing program relationship in both directions first, so a model
                // with no program ends up with none and a new program replaces the old one.
                DeleteRelationships(objectByModelUID, "RENVATECLinkedInProgram", ExpandRelationDirection.Both, "Deleted");
                if (linkedIn.RENVATECProgram != null)
                {
                    CreateRelationship(spfContainer, "RENVATECLinkedInProgram", objectByModelUID, GetObjectByRENVATECModel(linkedIn.RENVATECProgram));
                }
                spfContainer.Commit();
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Deletes the stored object behind the model with the "Deleted" option.
        /// </summary>
        public void Delete(RENVATECLinkedIn linkedIn)
        {
            try
            {
                DeleteModel(linkedIn, "Deleted");
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Sends a "MMSSOIDeleteLinkedIn" server request with the machine name as its only query
        /// element; the server does the deletion and nothing is committed through a container here.
        /// </summary>
        public void DeleteLinkedIn(string machineName)
        {
            try
            {
                ServerRequest serverRequest = new ServerRequest(_spfSessionData, "MMSSOIDeleteLinkedIn");
                serverRequest.AddQueryElement("MachineName", machineName);
                ServerRequestExecute(serverRequest);
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Returns null for a null or empty UID or when no object matches, and otherwise a model
        /// built from the stored object. The lookup uses a model that carries only the UID.
        /// </summary>
        public RENVATECLinkedIn GetLinkedIn(string uid)
        {
            if (string.IsNullOrEmpty(uid))
            {
                return null;
            }
            IObject objectByModelUID = GetObjectByModelUID(new RENVATECLinkedIn(uid), true);
            if (objectByModelUID == null)
            {
                return null;
            }
            return new RENVATECLinkedIn(objectByModelUID);
        }

        /// <summary>
        /// Loads every object that has the linked-in interface and turns each into a model with its
        /// program and user filled in by CreateRENVATECLinkedIn.
        /// </summary>
        private IList<RENVATECLinkedIn> GetRENVATECLinkedIns()
        {
            List<RENVATECLinkedIn> list = new List<RENVATECLinkedIn>();
            try
            {
                foreach (IObject item in FindRENVATECObjectsByInterface(new RENVATECLinkedIn()))
                {
                    RENVATECLinkedIn item2 = CreateRENVATECLinkedIn(item);
                    list.Add(item2);
                }
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
            return list;
        }

        /// <summary>
        /// Queries objects that have the IMMSLinkedIn interface and whose client IP equals clientIP
        /// exactly; several matches can come back in the returned dictionary.
        /// </summary>
        private IObjectDictionary GetLinkedInObjectsByIP(string clientIP)
        {
            QueryRequest queryRequest = new QueryRequest(_spfSessionData, false);
            queryRequest.AddQueryInterface("IMMSLinkedIn");
            queryRequest.AddQueryPropertyWithCriteria("IMMSLinkedIn", "RENVATECLinkedInClientIP", "=", clientIP);
            return queryRequest.ExecuteQuery().IObjectDictionary;
        }

        /// <summary>
        /// Builds a model from the object, then fills in the program and the user from their
        /// relationships, each filtered by the class name of that model type; a relationship that
        /// is missing leaves that property as the constructor set it.
        /// </summary>
        private RENVATECLinkedIn CreateRENVATECLinkedIn(IObject obj)
        {
            RENVATECLinkedIn renvaTecLinkedIn = new RENVATECLinkedIn(obj);
            IObject end2Object = GetEnd2Object(obj, "RENVATECLinkedInProgram", GetClassName(new RENVATECProgram()));
            if (end2Object != null)
            {
                renvaTecLinkedIn.RENVATECProgram = GetProgramByObject(end2Object);
            }
            IObject end2Object2 = GetEnd2Object(obj, "RENVATECLinkedInUser", GetClassName(new RENVATECUser()));
            if (end2Object2 != null)
            {
                renvaTecLinkedIn.RENVATECUser = GetUserByObject(end2Object2);
            }
            return renvaTecLinkedIn;
        }

        /// <summary>
        /// Fills machine.RENVATECLinkedIns with at most one linked-in: the object that points to
        /// this machine through RENVATECLinkedInMachine. The list is always non-null afterwards. If
        /// the machine itself cannot be found, the list keeps any entries it had; if no linked-in
        /// points to it, the list is emptied.
        /// </summary>
        private void SetMachineLinkedIn(RENVATECMachine machine)
        {
            if (machine == null)
            {
                return;
            }
            if (machine.RENVATECLinkedIns == null)
            {
                machine.RENVATECLinkedIns = new List<RENVATECLinkedIn>();
            }
            IObject objectByModelUID = GetObjectByModelUID(machine, false);
            if (objectByModelUID == null)
            {
                return;
            }
            IObject end1Object = GetEnd1Object(objectByModelUID, "RENVATECLinkedInMachine", "RENVATECLinkedIn", ExpandRelationSource.Server);
            if (end1Object == null)
            {
                machine.RENVATECLinkedIns.Clear();
                return;
            }
            // Links the new model back to the machine instance that was passed in, not to a newly
            // loaded copy.
            RENVATECLinkedIn renvaTecLinkedIn = new RENVATECLinkedIn(end1Object);
            renvaTecLinkedIn.RENVATECMachineUID = machine.UID;
            renvaTecLinkedIn.RENVATECMachine = machine;
            IObject end2Object = GetEnd2Object(end1Object, "RENVATECLinkedInUser", GetClassName(new RENVATECUser()));
            // The user is loaded when the model has none, or when it has one whose UID differs
            // from the related user object's.
            if ((end2Object != null && renvaTecLinkedIn.RENVATECUser != null && renvaTecLinkedIn.RENVATECUser.UID != end2Object.UID) || renvaTecLinkedIn.RENVATECUser == null)
            {
                renvaTecLinkedIn.RENVATECUser = GetUserByObject(end2Object);
            }
            // Clears the list before adding, so earlier entries are replaced rather than added to.
            machine.RENVATECLinkedIns.Clear();
            machine.RENVATECLinkedIns.Add(renvaTecLinkedIn);
        }

        /// <summary>
        /// Creates a login record linked to its machine and user, and links the linked-in to the
        /// record with the linked-in as the first end. All three links are created without null
        /// checks. After a successful save, the model becomes the session's current login record in
        /// _loginRecord.
        /// </summary>
        public void Save(RENVATECLoginKindRecord renvatecModel)
        {
            try
            {
                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref _spfSessionData);
                IObject iObject = CreateNewObject(spfContainer, renvatecModel);
                if (iObject == null)
                {
                    return;
                }
                renvatecModel.CopyTo(iObject);
                CreateRelationship(spfContainer, "RENVATECLoginRecordMachine", iObject, GetObjectByRENVATECModel(renvatecModel.RENVATECMachine));
                CreateRelationship(spfContainer, "RENVATECLoginRecordUser", iObject, GetObjectByRENVATECModel(renvatecModel.RENVATECUser));
                CreateRelationship(spfContainer, "RENVATECLinkedInLoginRecord", GetObjectByRENVATECModel(renvatecModel.RENVATECLinkedIn), iObject);
                IObject iObject2 = CommitChanges(spfContainer, GetClassName(renvatecModel));
                if (iObject2 != null)
                {
                    renvatecModel.UpdateAfterSave(iObject2);
                }
                // Assigned once the commit returns, even if it returned no object.
                _loginRecord = renvatecModel;
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Writes only the record's properties, such as its times, to the stored object;
        /// relationships are not touched. A record whose UID finds no object is skipped.
        /// </summary>
        public void Update(RENVATECLoginKindRecord loginRecord)
        {
            try
            {
                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref _spfSessionData);
                IObject objectByModelUID = GetObjectByModelUID(loginRecord, false);
                if (objectByModelUID == null)
                {
                    return;
                }
                UpdateProperties(spfContainer, loginRecord, objectByModelUID);
                spfContainer.Commit();
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Starts a new client login record at the current UTC time and saves it through Save,
        /// which also makes it the current _loginRecord.
        /// </summary>
        public void CreateClientLoginRecord()
        {
            // Sets the create scope before Save so the new object is created in that scope.
            SetCreateScopeToConfigureTop();
            RENVATECLoginKindRecord renvatecModel = new RENVATECLoginKindRecord
            {
                RENVATECLoginKindRecordStartTime = DateTime.UtcNow,
                Name = "RENVATECLoginKindRecord" + DateTime.UtcNow.ToString(CultureInfo.InvariantCulture),
                RENVATECLoginKindRecordSource = "RENVATEC Client"
            };
            Save(renvatecModel);
        }

        /// <summary>
        /// Returns null for a null or empty UID or when no object matches, and otherwise a record
        /// built from the stored object. The final return null is reached only if ThrowException
        /// returns instead of throwing.
        /// </summary>
        public RENVATECLoginKindRecord GetLoginRecordByUID(string strUID)
        {
            try
            {
                if (string.IsNullOrEmpty(strUID))
                {
                    return null;
                }
                RENVATECLoginKindRecord renvaTecLoginKindRecord = new RENVATECLoginKindRecord(strUID);
                IObject objectByRENVATECModel = GetObjectByRENVATECModel(renvaTecLoginKindRecord);
                if (objectByRENVATECModel == null)
                {
                    return null;
                }
                renvaTecLoginKindRecord = new RENVATECLoginKindRecord(objectByRENVATECModel);
                return renvaTecLoginKindRecord;
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
            return null;
        }

        /// <summary>
        /// Returns every record found by interface; this parameterless form applies no date filter.
        /// </summary>
        private IList<RENVATECLoginKindRecord> GetLoginKindRecordsBetweenStartEndDate()
        {
            List<RENVATECLoginKindRecord> list = new List<RENVATECLoginKindRecord>();
            try
            {
                foreach (IObject item in FindRENVATECObjectsByInterface(new RENVATECLoginKindRecord()))
                {
                    RENVATECLoginKindRecord item2 = new RENVATECLoginKindRecord(item);
                    list.Add(item2);
                }
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
            return list;
        }

        /// <summary>
        /// Builds the login records for one machine within the window from startDate to endDate,
        /// with each record's times clipped to that window. The records are changed in place. If
        /// one record covers the whole window, it is returned alone with both times set to the
        /// bounds. Otherwise the list holds, in this order, a record starting before the window,
        /// the records inside it, a record ending after it, and a session that is still logged in.
        /// </summary>
        private IList<RENVATECLoginKindRecord> GetAllLoginKindRecords(RENVATECMachine machine, DateTime startDate, DateTime endDate)
        {
            List<RENVATECLoginKindRecord> list = new List<RENVATECLoginKindRecord>();
            RENVATECLoginKindRecord loginKindRecordIncludeStartEndDate = GetLoginKindRecordIncludeStartEndDate(machine, startDate, endDate);
            if (loginKindRecordIncludeStartEndDate != null)
            {
                // With a window from 08:00 to 17:00, a record running from 07:00 to 18:00 is
                // returned as 08:00 to 17:00.
                loginKindRecordIncludeStartEndDate.RENVATECLoginKindRecordStartTime = startDate;
                loginKindRecordIncludeStartEndDate.RENVATECLoginKindRecordEndTime = endDate;
                list.Add(loginKindRecordIncludeStartEndDate);
                return list;
            }
            RENVATECLoginKindRecord loginKindRecordStartBeforeStartDate = GetLoginKindRecordStartBeforeStartDate(machine, startDate, endDate);
            if (loginKindRecordStartBeforeStartDate != null)
            {
                // Only the start is clipped here: a record from 07:00 to 09:00 becomes 08:00 to
                // 09:00.
                loginKindRecordStartBeforeStartDate.RENVATECLoginKindRecordStartTime = startDate;
                list.Add(loginKindRecordStartBeforeStartDate);
            }
            // The records between the dates are added as returned, without clipping.
            IList<RENVATECLoginKindRecord> loginKindRecordsBetweenStartEndDate = GetLoginKindRecordsBetweenStartEndDate(machine, startDate, endDate);
            if (loginKindRecordsBetweenStartEndDate != null && loginKindRecordsBetweenStartEndDate.Count > 0)
            {
                list.AddRange(loginKindRecordsBetweenStartEndDate);
            }
            RENVATECLoginKindRecord loginKindRecordEndAfterEndDate = GetLoginKindRecordEndAfterEndDate(machine, startDate, endDate);
            if (loginKindRecordEndAfterEndDate != null)
            {
                // Only the end is clipped here: a record from 16:00 to 18:00 becomes 16:00 to
                // 17:00.
                loginKindRecordEndAfterEndDate.RENVATECLoginKindRecordEndTime = endDate;
                list.Add(loginKindRecordEndAfterEndDate);
            }
            RENVATECLoginKindRecord loginKindRecordIsLogin = GetLoginKindRecordIsLogin(machine, startDate, endDate);
            if (loginKindRecordIsLogin != null)
            {
                // A session that is still logged in has no real end, so it is given endDate; its
                // start is moved to startDate only if it began earlier.
                loginKindRecordIsLogin.RENVATECLoginKindRecordEndTime = endDate;
                if (loginKindRecordIsLogin.RENVATECLoginKindRecordStartTime < startDate)
                {
                    loginKindRecordIsLogin.RENVATECLoginKindRecordStartTime = startDate;
                }
                list.Add(loginKindRecordIsLogin);
            }
            return list;
        }
    }
}
