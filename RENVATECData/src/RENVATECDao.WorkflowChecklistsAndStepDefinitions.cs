/*
 * Maps workflow checklist items, step definitions, step classes, template types, step types and
 * step statuses between model objects and objects in the session held by _spfSessionData. Read
 * methods query that session by interface, expand the relations they need, and copy Name,
 * Description, UID, related UIDs and selected properties into new model instances. Write methods
 * build one ContainerObjectDictionary over the same session. They create or fetch the target
 * object, set its properties and relationships, add it to the container, and write everything with
 * a single commit at the end. Every method that builds a trace string logs entry and exit on both
 * the normal and the rethrow path. GetWorkflowStepClasses builds no trace string and logs nothing.
 */
using RENVATECStrings;
using RENVATEC.Data.Models;
using RENVATEC.Unity;
using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {

        /// <summary>
        /// Checklist update
        /// </summary>
        public void UpdateChecklistItems(List<WorkflowChecklistItem> checklistItems)
        {
            // The trace string joins the reflected type's full name (empty when ReflectedType is
            // null) and the current method name through a resource format string. Each traced
            // method in this class builds it the same way, so the enter and exit lines of one call
            // share a label.
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                // LogEnter sits inside the try, so a failure while logging entry still reaches the
                // catch and its LogExit.
                this.logger.LogEnter(log4NetMethodTrace);

                // An empty list is rejected before any container is built. A null list fails at
                // Count with a NullReferenceException, which the catch below logs and rethrows.
                if (checklistItems.Count == 0)
                {
                    this.logger.LogInfo("Zero checklistItems to Update");
                    this.logger.LogExit(log4NetMethodTrace);

                    // This exception is caught by the handler below, so exit is logged a second
                    // time there before it reaches the caller.
                    throw new Exception("No checklist items to update.");
                }

                // One container over the shared session collects every changed item, so the single
                // Commit after the loop writes them together. The session field is passed by ref.
                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref this._spfSessionData);

                foreach (WorkflowChecklistItem checklistItem in checklistItems)
                {
                    // Each item is looked up by UID. Only Description and the upload-extension
                    // property are overwritten; Name is left as stored.
                    IObject wfChecklistItemObject = this.GetObjectByUID(checklistItem.UID);

                    wfChecklistItemObject.Description = checklistItem.Description;
                    // A null extension is written as an empty string. Clearing the extension in
                    // the model therefore clears it on the stored object instead of leaving the
                    // old value in place.
                    if (checklistItem.FileUploadExtension != null)
                    {
                        wfChecklistItemObject.Interfaces["ISPFWorkflowStepChkLstItem"].Properties["MMSWFChkLstItemFileUploadExts"].SetValue(checklistItem.FileUploadExtension);
                    }
                    else
                    {
                        wfChecklistItemObject.Interfaces["ISPFWorkflowStepChkLstItem"].Properties["MMSWFChkLstItemFileUploadExts"].SetValue(String.Empty);
                    }

                    spfContainer.Add(wfChecklistItemObject);
                }

                // Commit runs once, after every item is in the container. If any lookup or
                // SetValue throws first, control goes to the catch and Commit is never called, so
                // none of the items in the list are written.
                spfContainer.Commit();           
                this.logger.LogExit(log4NetMethodTrace);
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                // The bare throw rethrows the original exception with its stack trace intact.
                throw;
            }
        }

        /// <summary>
        /// Checklist delete
        /// </summary>
        public void DeleteChecklistItems(List<WorkflowChecklistItem> checklistItems)
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                this.logger.LogEnter(log4NetMethodTrace);

                // Same guard as in UpdateChecklistItems: an empty list throws after logging, and a
                // null list fails at Count.
                if (checklistItems.Count == 0)
                {
                    this.logger.LogInfo("Zero checklistItems to Delete");
                    this.logger.LogExit(log4NetMethodTrace);

                    throw new Exception("No checklist items to delete.");
                }

                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref this._spfSessionData);

                foreach (WorkflowChecklistItem checklistItem in checklistItems)
                {
                    // Items are resolved by UID one at a time. Every deletion goes into the same
                    // container, so nothing is written until the Commit after the loop.
                    IObject wfChecklistItemObject = this.GetObjectByUID(checklistItem.UID);

                    // DeleteModel receives the shared container, the fetched object and the
                    // literal "Terminated".
                    this.DeleteModel(spfContainer, wfChecklistItemObject, "Terminated");

                }

                spfContainer.Commit();
                this.logger.LogExit(log4NetMethodTrace);

            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
        }


        /// <summary>
        /// Builds a new SPFWorkflowStepChkLstItem object from the model's Name and Description and
        /// sets its upload-extension property, writing an empty string when the model has none. The
        /// returned object is neither added to a container nor committed by this method.
        /// </summary>
        private IObject createWorkflowChecklistItem(WorkflowChecklistItem checklistItem)
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                this.logger.LogEnter(log4NetMethodTrace);

                IObject wfChecklistItemObject = CreateObject("SPFWorkflowStepChkLstItem", checklistItem.Name, checklistItem.Description);

                if (checklistItem.FileUploadExtension != null)
                {
                    wfChecklistItemObject.Interfaces["ISPFWorkflowStepChkLstItem"].Properties["MMSWFChkLstItemFileUploadExts"].SetValue(checklistItem.FileUploadExtension);
                }
                else
                {
                    wfChecklistItemObject.Interfaces["ISPFWorkflowStepChkLstItem"].Properties["MMSWFChkLstItemFileUploadExts"].SetValue(String.Empty);
                }

                this.logger.LogExit(log4NetMethodTrace);
                return wfChecklistItemObject;
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
        }



        /// <summary>
        /// Returns every ISPFStepDef object in the session as a WorkflowStepDefinition. With no
        /// session the result is an empty list, not null.
        /// </summary>
        public List<WorkflowStepDefinition> GetWorkflowStepDefinitions()
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);
            // LogEnter runs before the try here, so exactly one LogExit follows it: either in the
            // catch or before the return.
            this.logger.LogEnter(log4NetMethodTrace);

            List<WorkflowStepDefinition> stepDefinitionList = new List<WorkflowStepDefinition>();
            try
            {
                if (this._spfSessionData != null)
                {
                    IObjectDictionary allStepDefinitions = this._spfSessionData.GetObjectsByName("*", "ISPFStepDef");
                    // Both relations later read through getEnd2UID are expanded on the whole
                    // result set before enumeration starts.
                    allStepDefinitions.ExpandRelation("+SPFStepDefStepClass", "", null);
                    allStepDefinitions.ExpandRelation("+RENVATECStepDefApplication", "", null);
                    IObjectEnumerator enumerator = allStepDefinitions.GetEnumerator();
                    while (enumerator.MoveNext())
                    {
                        IObject spfObjectSingle = enumerator.Value;

                        // Null entries from the enumerator are skipped rather than added as empty
                        // definitions.
                        if (spfObjectSingle != null)
                        {
                            WorkflowStepDefinition stepDefinition = new WorkflowStepDefinition();

                            stepDefinition.Name = spfObjectSingle.Properties["Name"].ToDisplayString();
                            stepDefinition.Description = spfObjectSingle.Properties["Description"].ToDisplayString();
                            stepDefinition.UID = spfObjectSingle.Properties["UID"].ToDisplayString();

                            // PostClassName falls back to an empty string when the object lacks
                            // the ISPFStepDef interface or its SPFStepPostClass property, so the
                            // model never carries null for it.
                            if (spfObjectSingle.IObject.Interfaces.Contains("ISPFStepDef") && spfObjectSingle.IObject.Interfaces["ISPFStepDef"].Properties.Contains("SPFStepPostClass"))
                            {
                                stepDefinition.PostClassName = spfObjectSingle.IObject.Interfaces["ISPFStepDef"].Properties["SPFStepPostClass"].ToString();
                            }
                            else
                            {
                                stepDefinition.PostClassName = String.Empty;
                            }

                            // Step class and application UIDs come from getEnd2UID, called with
                            // the relation names expanded above.
                            stepDefinition.StepClassUID = this.getEnd2UID(spfObjectSingle, "SPFStepDefStepClass");
                            stepDefinition.StepApplicationUID = this.getEnd2UID(spfObjectSingle, "RENVATECStepDefApplication");

                            stepDefinitionList.Add(stepDefinition);
                        }
                    }                   
                }
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
            
            this.logger.LogExit(log4NetMethodTrace);
            return stepDefinitionList;
        }


        /// <summary>
        /// Creates a new SPFStepDef object and its relationships in one container, commits, and
        /// writes the new UID back into the model.
        /// </summary>
        public void Save(WorkflowStepDefinition stepDefinition)
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                this.logger.LogEnter(log4NetMethodTrace);

                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref this._spfSessionData);

                IObject stepDefinitionObject = CreateObject("SPFStepDef", stepDefinition.Name, stepDefinition.Description);
                // The post class property is set before the object is added to the container. The
                // relationships below are then created against this same object.
                stepDefinitionObject.Interfaces["ISPFStepDef"].Properties["SPFStepPostClass"].SetValue(stepDefinition.PostClassName);
                spfContainer.Add(stepDefinitionObject);

                // The step-class relationship is always created, whatever StepClassUID holds. The
                // application relationship is created only when StepApplicationUID is neither null
                // nor empty.
                this.createRelationship(spfContainer, "SPFStepDefStepClass", 2, stepDefinitionObject, stepDefinition.StepClassUID);

                if (!stepDefinition.StepApplicationUID.IsNullOrEmpty())
                {
                    createRelationship(spfContainer, "RENVATECStepDefApplication", 2, stepDefinitionObject, stepDefinition.StepApplicationUID);
                }

                // CommitChanges gets the container and the class name "SPFStepDef", and its result
                // supplies the generated UID. When it returns null, stepDefinition.UID keeps
                // whatever value it had before the call.
                var newStepDefinitionObj = CommitChanges(spfContainer, "SPFStepDef");
                if(newStepDefinitionObj != null){
                    stepDefinition.UID = newStepDefinitionObj.UID;
                }

                this.logger.LogExit(log4NetMethodTrace);
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
        }


        /// <summary>
        /// Updates an existing step definition found by UID. Description, post class and both
        /// relationships change; Name is not written.
        /// </summary>
        public void Update(WorkflowStepDefinition stepDefinition)
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                this.logger.LogEnter(log4NetMethodTrace);

                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref this._spfSessionData);

                //get step definition object
                IObject stepDefinitionObject = GetObjectByUID(stepDefinition.UID);
                stepDefinitionObject.Description = stepDefinition.Description;
                stepDefinitionObject.Interfaces["ISPFStepDef"].Properties["SPFStepPostClass"].SetValue(stepDefinition.PostClassName);
                spfContainer.Add(stepDefinitionObject);

                // Both relationships go through updateRelationship on every call. Unlike Save, the
                // application relation is passed even when StepApplicationUID is null or empty;
                // how such a value is handled is decided inside updateRelationship.
                this.updateRelationship(spfContainer, "SPFStepDefStepClass", 2, stepDefinitionObject, stepDefinition.StepClassUID);
                this.updateRelationship(spfContainer, "RENVATECStepDefApplication", 2, stepDefinitionObject, stepDefinition.StepApplicationUID);

                // A plain Commit is used here rather than CommitChanges, because the UID is
                // already known.
                spfContainer.Commit();
                this.logger.LogExit(log4NetMethodTrace);
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
        }

        /// <summary>
        /// Deletes one step definition by UID through DeleteModel with "Terminated", using its own
        /// container and commit.
        /// </summary>
        public void Delete(WorkflowStepDefinition stepDefinition)
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                this.logger.LogEnter(log4NetMethodTrace);

                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref this._spfSessionData);

                IObject stepDefinitionObject = GetObjectByUID(stepDefinition.UID);
                DeleteModel(spfContainer, stepDefinitionObject, "Terminated");

                spfContainer.Commit();
                this.logger.LogExit(log4NetMethodTrace);
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
        }


        /// <summary>
        /// Maps every ISPFStepDefClass object to a WorkflowStepClass, with the step-type UID, six
        /// email-definition UIDs and four settings. Nothing is logged. With no session the method
        /// returns null rather than an empty list.
        /// </summary>
        public List<WorkflowStepClass> GetWorkflowStepClasses()
        {
            List<WorkflowStepClass> stepClassList = new List<WorkflowStepClass>();
            try
            {
                if (this._spfSessionData != null)
                {
                    IObjectDictionary allStepClasses = this._spfSessionData.GetObjectsByName("*", "ISPFStepDefClass");
                    // The seven relations read through getEnd2UID below are expanded on the result
                    // set before enumeration.
                    allStepClasses.ExpandRelation("+SPFStepClassStepType", "", null);
                    allStepClasses.ExpandRelation("+SPFStepClassInfoEmail", "", null);
                    allStepClasses.ExpandRelation("+SPFStepClassSignOffEmail", "", null);
                    allStepClasses.ExpandRelation("+SPFStepClassActionEmail", "", null);
                    allStepClasses.ExpandRelation("+SPFStepClassClaimEmail", "", null);
                    allStepClasses.ExpandRelation("+SPFStepClassOverdueEmail", "", null);
                    allStepClasses.ExpandRelation("+SPFStepClassRejectEmail", "", null);
                    IObjectEnumerator enumerator = allStepClasses.GetEnumerator();
                    while (enumerator.MoveNext())
                    {
                        // Unlike the other readers in this file, entries are used without a null
                        // check.
                        IObject spfObjectSingle = enumerator.Value;

                        WorkflowStepClass stepClass = new WorkflowStepClass();

                        stepClass.Name = spfObjectSingle.Properties["Name"].ToDisplayString();
                        stepClass.Description = spfObjectSingle.Properties["Description"].ToDisplayString();
                        stepClass.UID = spfObjectSingle.Properties["UID"].ToDisplayString();

                        //SPFStepClassStepType
                        stepClass.StepTypeUID = this.getEnd2UID(spfObjectSingle, "SPFStepClassStepType");

                        //SPFStepClassInfoEmail
                        stepClass.InfoEmailDefUID = this.getEnd2UID(spfObjectSingle, "SPFStepClassInfoEmail");

                        //SPFStepClassSignOffEmail
                        stepClass.SignOffEmailDefUID = this.getEnd2UID(spfObjectSingle, "SPFStepClassSignOffEmail");

                        //SPFStepClassActionEmail
                        stepClass.ActionEmailDefUID = this.getEnd2UID(spfObjectSingle, "SPFStepClassActionEmail");

                        //SPFStepClassClaimEmail
                        stepClass.ClaimEmailDefUID = this.getEnd2UID(spfObjectSingle, "SPFStepClassClaimEmail");

                        //SPFStepClassOverdueEmail
                        stepClass.OverdueEmailDefUID = this.getEnd2UID(spfObjectSingle, "SPFStepClassOverdueEmail");

                        //SPFStepClassRejectEmail
                        stepClass.RejectEmailDefUID = this.getEnd2UID(spfObjectSingle, "SPFStepClassRejectEmail");

                        // Each optional setting is read only when the object has the
                        // ISPFStepDefClass interface and that property. Missing booleans become
                        // false and a missing process class name becomes empty, which are the same
                        // defaults SetStepClassValues writes.
                        if (spfObjectSingle.Interfaces.Contains("ISPFStepDefClass") && spfObjectSingle.Interfaces["ISPFStepDefClass"].Properties.Contains("SPFPasswordReqdForSignoff"))
                        {
                            stepClass.PasswordRequiredForSignoff = spfObjectSingle.Interfaces["ISPFStepDefClass"].Properties["SPFPasswordReqdForSignoff"].ToBoolean();
                        }
                        else
                        {
                            stepClass.PasswordRequiredForSignoff = false;
                        }

                        if (spfObjectSingle.Interfaces.Contains("ISPFStepDefClass") && spfObjectSingle.Interfaces["ISPFStepDefClass"].Properties.Contains("SPFProcessClassName"))
                        {
                            stepClass.ProcessClassName = spfObjectSingle.Interfaces["ISPFStepDefClass"].Properties["SPFProcessClassName"].ToDisplayString();
                        }
                        else
                        {
                            stepClass.ProcessClassName = String.Empty;
                        }

                        if (spfObjectSingle.Interfaces.Contains("ISPFStepDefClass") && spfObjectSingle.Interfaces["ISPFStepDefClass"].Properties.Contains("SPFPreventRejectInd"))
                        {
                            stepClass.PreventStepRejection = spfObjectSingle.Interfaces["ISPFStepDefClass"].Properties["SPFPreventRejectInd"].ToBoolean();
                        }
                        else
                        {
                            stepClass.PreventStepRejection = false;
                        }

                        if (spfObjectSingle.Interfaces.Contains("ISPFStepDefClass") && spfObjectSingle.Interfaces["ISPFStepDefClass"].Properties.Contains("SPFProgressWithoutAcknowledgement"))
                        {
                            stepClass.ContinueWithoutUserAcknowledgement = spfObjectSingle.Interfaces["ISPFStepDefClass"].Properties["SPFProgressWithoutAcknowledgement"].ToBoolean();
                        }
                        else
                        {
                            stepClass.ContinueWithoutUserAcknowledgement = false;
                        }

                        stepClassList.Add(stepClass);
                    }

                    // The list is returned from inside the session check, so the final return null
                    // is reached only when _spfSessionData is null.
                    return stepClassList;
                }
            }
            catch (Exception ex)
            {
                // Rethrows unchanged; unlike the other methods no exit is logged.
                throw;
            }

            return null;
        }


        /// <summary>
        /// Creates a new SPFStepDefClass object, writes its settings, adds it to a container,
        /// creates its relationships, commits, and copies the resulting UID into stepClass.
        /// </summary>
        public void Save(WorkflowStepClass stepClass)
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                this.logger.LogEnter(log4NetMethodTrace);

                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref this._spfSessionData);

                IObject stepClassObject = CreateObject("SPFStepDefClass", stepClass.Name, stepClass.Description);
                // Runs before Add so the object enters the container with its settings in place.
                // It also replaces null settings on stepClass itself.
                this.SetStepClassValues(stepClass, stepClassObject);

                spfContainer.Add(stepClassObject);
                // Relationships are created only after the object is in the container, each
                // pointing from stepClassObject to a UID taken from the model.
                this.CreateStepClassRelationships(spfContainer, stepClass, stepClassObject);

                // As with step definitions, a null result from CommitChanges leaves stepClass.UID
                // unchanged.
                var newStepClassObj = CommitChanges(spfContainer, "SPFStepDefClass");
                if (newStepClassObj != null)
                {
                    stepClass.UID = newStepClassObj.UID;
                }

                this.logger.LogExit(log4NetMethodTrace);
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
        }


        /// <summary>
        /// Updates an existing step class found by UID. Unlike Update for step definitions, this
        /// overwrites Name as well as Description, settings and relationships.
        /// </summary>
        public void Update(WorkflowStepClass stepClass)
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                this.logger.LogEnter(log4NetMethodTrace);

                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref this._spfSessionData);

                //get step class object
                IObject stepClassObject = this.GetObjectByUID(stepClass.UID);
                stepClassObject.Name = stepClass.Name;
                stepClassObject.Description = stepClass.Description;
                this.SetStepClassValues(stepClass, stepClassObject);

                spfContainer.Add(stepClassObject);
                // All seven relationships pass through updateRelationship, including empty email
                // UIDs that Save would have skipped.
                this.UpdateStepClassRelationships(spfContainer, stepClass, stepClassObject);

                spfContainer.Commit();
                this.logger.LogExit(log4NetMethodTrace);
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
        }

        /// <summary>
        /// Deletes one step class by UID through DeleteModel with "Terminated", using its own
        /// container and commit.
        /// </summary>
        public void Delete(WorkflowStepClass stepClass)
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                this.logger.LogEnter(log4NetMethodTrace);

                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref this._spfSessionData);

                IObject stepClassObject = GetObjectByUID(stepClass.UID);
                DeleteModel(spfContainer, stepClassObject, "Terminated");

                spfContainer.Commit();
                this.logger.LogExit(log4NetMethodTrace);
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
        }


        /// <summary>
        /// Turns null settings on the model into defaults, with false for the three flags and an
        /// empty string for the process class name, and then writes all four to ISPFStepDefClass
        /// properties. The model is changed in place, so the caller sees the defaults after Save or
        /// Update.
        /// </summary>
        private void SetStepClassValues(WorkflowStepClass stepClass, IObject stepClassObject)
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                this.logger.LogEnter(log4NetMethodTrace);

                if (stepClass.PasswordRequiredForSignoff == null)
                {
                    stepClass.PasswordRequiredForSignoff = false;
                }

                if (stepClass.ProcessClassName == null)
                {
                    stepClass.ProcessClassName = String.Empty;
                }

                if (stepClass.PreventStepRejection == null)
                {
                    stepClass.PreventStepRejection = false;
                }

                if (stepClass.ContinueWithoutUserAcknowledgement == null)
                {
                    stepClass.ContinueWithoutUserAcknowledgement = false;
                }

                // Example: a model with PasswordRequiredForSignoff null and ProcessClassName "X"
                // writes false and "X" here, and its PasswordRequiredForSignoff now reads false.
                stepClassObject.Interfaces["ISPFStepDefClass"].Properties["SPFPasswordReqdForSignoff"].SetValue(stepClass.PasswordRequiredForSignoff);
                stepClassObject.Interfaces["ISPFStepDefClass"].Properties["SPFProcessClassName"].SetValue(stepClass.ProcessClassName);
                stepClassObject.Interfaces["ISPFStepDefClass"].Properties["SPFPreventRejectInd"].SetValue(stepClass.PreventStepRejection);
                stepClassObject.Interfaces["ISPFStepDefClass"].Properties["SPFProgressWithoutAcknowledgement"].SetValue(stepClass.ContinueWithoutUserAcknowledgement);
                this.logger.LogExit(log4NetMethodTrace);
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
        }

        /// <summary>
        /// Creates the step-type relationship unconditionally and each email relationship only when
        /// its definition UID is non-null and non-empty. Every relationship call in this file
        /// passes 2 as the third argument.
        /// </summary>
        private void CreateStepClassRelationships(ContainerObjectDictionary spfContainer, WorkflowStepClass stepClass, IObject stepClassObject)
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                this.logger.LogEnter(log4NetMethodTrace);

                this.createRelationship(spfContainer, "SPFStepClassStepType", 2, stepClassObject, stepClass.StepTypeUID);

                // Example: a class with only InfoEmailDefUID and RejectEmailDefUID set gets three
                // relationships, for step type, info email and reject email; the other four email
                // branches are skipped.
                if (!stepClass.InfoEmailDefUID.IsNullOrEmpty())
                {
                    createRelationship(spfContainer, "SPFStepClassInfoEmail", 2, stepClassObject, stepClass.InfoEmailDefUID);
                }

                if (!stepClass.SignOffEmailDefUID.IsNullOrEmpty())
                {
                    createRelationship(spfContainer, "SPFStepClassSignOffEmail", 2, stepClassObject, stepClass.SignOffEmailDefUID);
                }

                if (!stepClass.ActionEmailDefUID.IsNullOrEmpty())
                {
                    createRelationship(spfContainer, "SPFStepClassActionEmail", 2, stepClassObject, stepClass.ActionEmailDefUID);
                }

                if (!stepClass.ClaimEmailDefUID.IsNullOrEmpty())
                {
                    createRelationship(spfContainer, "SPFStepClassClaimEmail", 2, stepClassObject, stepClass.ClaimEmailDefUID);
                }

                if (!stepClass.OverdueEmailDefUID.IsNullOrEmpty())
                {
                    createRelationship(spfContainer, "SPFStepClassOverdueEmail", 2, stepClassObject, stepClass.OverdueEmailDefUID);
                }

                if (!stepClass.RejectEmailDefUID.IsNullOrEmpty())
                {
                    createRelationship(spfContainer, "SPFStepClassRejectEmail", 2, stepClassObject, stepClass.RejectEmailDefUID);
                }

                this.logger.LogExit(log4NetMethodTrace);
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
        }

        /// <summary>
        /// Passes all seven related UIDs to updateRelationship without any filtering, so null or
        /// empty email UIDs reach it too. Handling of those values is left to updateRelationship.
        /// </summary>
        private void UpdateStepClassRelationships(ContainerObjectDictionary spfContainer, WorkflowStepClass stepClass, IObject stepClassObject)
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);

            try
            {
                this.logger.LogEnter(log4NetMethodTrace);

                this.updateRelationship(spfContainer, "SPFStepClassStepType", 2, stepClassObject, stepClass.StepTypeUID);
                this.updateRelationship(spfContainer, "SPFStepClassInfoEmail", 2, stepClassObject, stepClass.InfoEmailDefUID);
                this.updateRelationship(spfContainer, "SPFStepClassSignOffEmail", 2, stepClassObject, stepClass.SignOffEmailDefUID);
                this.updateRelationship(spfContainer, "SPFStepClassActionEmail", 2, stepClassObject, stepClass.ActionEmailDefUID);
                this.updateRelationship(spfContainer, "SPFStepClassClaimEmail", 2, stepClassObject, stepClass.ClaimEmailDefUID);
                this.updateRelationship(spfContainer, "SPFStepClassOverdueEmail", 2, stepClassObject, stepClass.OverdueEmailDefUID);
                this.updateRelationship(spfContainer, "SPFStepClassRejectEmail", 2, stepClassObject, stepClass.RejectEmailDefUID);

                this.logger.LogExit(log4NetMethodTrace);
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
        }




        /// <summary>
        /// Lists the workflow interfaces as WorkflowTemplateType entries and removes a leading
        /// "IMMS" from each name. Returns an empty list when there is no session or when the enum
        /// list object is not found.
        /// </summary>
        public List<WorkflowTemplateType> GetWorkflowTemplateTypes()
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);
            this.logger.LogEnter(log4NetMethodTrace);

            List<WorkflowTemplateType> templateTypeList = new List<WorkflowTemplateType>();
            try
            {
                // Template types come from the RENVATECWorkflowInterfaces enum list. Its end-2 objects
                // over EDG_EnumListTypeMetadata are the workflow interfaces.
                if (this._spfSessionData != null)
                {
                    IObject interfaceObject = this._spfSessionData.GetObjectByName("RENVATECWorkflowInterfaces", "IEnumListType");

                    IObjectDictionary allInterfaces = null;
                    // If the enum list object is missing, allInterfaces stays null and the loop
                    // below is skipped, so the list stays empty.
                    if (interfaceObject != null)
                    {
                        // The relations are taken from the enum list's end-1 side, and their end-2
                        // objects become the entries.
                        allInterfaces = interfaceObject.GetEnd1Relationships().GetRels("EDG_EnumListTypeMetadata", ExpandRelationSource.Id, true).GetEnd2s();
                    }

                    if (allInterfaces != null)
                    {
                        IObjectEnumerator enumerator = allInterfaces.GetEnumerator();
                        while (enumerator.MoveNext())
                        {
                            IObject spfObjectSingle = enumerator.Value;

                            if (spfObjectSingle != null)
                            {
                                WorkflowTemplateType templateType = new WorkflowTemplateType();

                                string name = spfObjectSingle.Properties["Name"].ToDisplayString();

                                // Only a leading prefix is removed, the four characters of "IMMS".
                                // For example, "IMMSReview" becomes "Review", while "ISPFReview"
                                // is kept as is.
                                if (name.StartsWith("IMMS"))
                                {
                                    name = name.Remove(0, 4);
                                }

                                templateType.Name = name;
                                templateType.Description = spfObjectSingle.Properties["Description"].ToDisplayString();
                                templateType.UID = spfObjectSingle.Properties["UID"].ToDisplayString();

                                templateTypeList.Add(templateType);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
            
            this.logger.LogExit(log4NetMethodTrace);
            return templateTypeList;
        }


        /// <summary>
        /// Maps every ISPFStepDefType object to its Name, Description and UID. Returns an empty
        /// list when there is no session.
        /// </summary>
        public List<WorkflowStepType> GetWorkflowStepTypes()
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);
            this.logger.LogEnter(log4NetMethodTrace);

            List<WorkflowStepType> stepTypeList = new List<WorkflowStepType>();
            try
            {
                if (this._spfSessionData != null)
                {
                    // No relations are expanded, because only each object's own properties are
                    // read.
                    IObjectEnumerator enumerator = this._spfSessionData.GetObjectsByName("*", "ISPFStepDefType").GetEnumerator();
                    while (enumerator.MoveNext())
                    {
                        IObject spfObjectSingle = enumerator.Value;

                        if (spfObjectSingle != null)
                        {
                            WorkflowStepType stepType = new WorkflowStepType();

                            stepType.Name = spfObjectSingle.Properties["Name"].ToDisplayString();
                            stepType.Description = spfObjectSingle.Properties["Description"].ToDisplayString();
                            stepType.UID = spfObjectSingle.Properties["UID"].ToDisplayString();

                            stepTypeList.Add(stepType);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
            
            this.logger.LogExit(log4NetMethodTrace);
            return stepTypeList;
        }


        /// <summary>
        /// Follows the same pattern as GetWorkflowStepTypes for ISPFWorkflowStepStatus objects: it
        /// skips null entries and returns an empty list when there is no session.
        /// </summary>
        public List<WorkflowTemplateStepStatus> GetWorkflowTemplateStepStatuses()
        {
            var methodInfo = MethodBase.GetCurrentMethod();
            string log4NetMethodTrace = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, methodInfo.ReflectedType?.FullName ?? string.Empty, methodInfo.Name);
            this.logger.LogEnter(log4NetMethodTrace);

            List<WorkflowTemplateStepStatus> templateStepStatusList = new List<WorkflowTemplateStepStatus>();
            try
            {
                if (this._spfSessionData != null)
                {
                    IObjectEnumerator enumerator = this._spfSessionData.GetObjectsByName("*", "ISPFWorkflowStepStatus").GetEnumerator();
                    while (enumerator.MoveNext())
                    {
                        IObject spfObjectSingle = enumerator.Value;

                        if (spfObjectSingle != null)
                        {
                            WorkflowTemplateStepStatus templateStepStatus = new WorkflowTemplateStepStatus();

                            templateStepStatus.Name = spfObjectSingle.Properties["Name"].ToDisplayString();
                            templateStepStatus.Description = spfObjectSingle.Properties["Description"].ToDisplayString();
                            templateStepStatus.UID = spfObjectSingle.Properties["UID"].ToDisplayString();

                            templateStepStatusList.Add(templateStepStatus);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                this.logger.LogExit(log4NetMethodTrace);
                throw;
            }
            
            // Exit is logged once on the normal path; on failure the catch has already logged it
            // before rethrowing.
            this.logger.LogExit(log4NetMethodTrace);
            return templateStepStatusList;
        }

    }
}
