/*
 * Handles workflow step checklists and the admin definitions around them on the SPF session held
 * by RENVATECDao. SaveWorkflowChecklistItems does most of the work. It resolves a step and its
 * checklist items, then writes values, comments, allocations and display order onto the items. It
 * attaches uploaded files through AttachFileToWorkflowObject, adds a completed-by relationship to
 * the session user if none exists, and sends everything as one server request. The remaining
 * public methods list, create, update and delete application definitions, email definitions,
 * checklist templates and checklist items. Reads enumerate every object matching a wildcard name
 * for one interface, and writes collect objects in a ContainerObjectDictionary and commit them.
 */
using System;
using System.Collections.Generic;

using SPF.Client.Administration;
using SPF.Client.Schema;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Expression;
using SPF.Client.Schema.Model;
using System.IO;
using SPF.Client.Schema.Collection;
using System.Security.Cryptography;

using RENVATEC.Data.Models;

using RENVATECStrings.Properties;


namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        #region Private Methods

        /// <summary>
        /// Check if the step has a checklist at all, checks primarily for CheckItems
        /// </summary>
        /// <param name="objWorkflowStep"></param>
        /// <returns></returns>
        private bool HasChecklistForWorkflowStep(IObject objWorkflowStep)
        {


            // The as cast yields null when the object does not expose ISPFWorkflowStep, and the
            // step then counts as having no checklist.
            ISPFWorkflowStep spfStep = objWorkflowStep.Interfaces["ISPFWorkflowStep"] as ISPFWorkflowStep;

            if (spfStep == null)
                return false;

            //check if the step has a checklist item to check
            IObject objWfsChecklist = SPFHelper.RENVATECWorkflowManager.GetCheckListForStep(spfStep);

            // With no checklist object linked to the step, there is nothing to check.
            if (objWfsChecklist == null)
                return false;

            //make sure the checklist is not already completed
            if (objWfsChecklist.GetEnd1Relationships().GetRel("SPFWorkflowStepChkLstCompletedBy", ExpandRelationSource.Cache) != null)
            {
                //checklist already completed
                return false;
            }

            // The items come from a second interface on the same object, ISPFObjectWorkflowStep.
            // The result is true only when a checklist exists, no completed-by relationship is
            // found for it in the cache, and the item collection is non-null and non-empty.
            ISPFObjectWorkflowStep ObjectWorkflowStepInfo = ((IObject)objWorkflowStep).Interfaces["ISPFObjectWorkflowStep"] as ISPFObjectWorkflowStep;

            return (((ObjectWorkflowStepInfo != null) && (ObjectWorkflowStepInfo.CheckListItems != null)
                    && (ObjectWorkflowStepInfo.CheckListItems.Count > 0)));
        }

        /// <summary>
        /// Returns true only when the step exposes ISPFObjectWorkflowStep, has at least one
        /// checklist item, and its SPFStepCompChkListInd flag reads true. Unlike
        /// HasChecklistForWorkflowStep, it ignores whether the checklist has already been
        /// completed.
        /// </summary>
        private bool IsChecklistRequiredToComplete(IObject objWorkflowStep)
        {
            bool ReturnValue = false;

            ISPFObjectWorkflowStep ObjectWorkflowStepInfo = ((IObject)objWorkflowStep).Interfaces["ISPFObjectWorkflowStep"] as ISPFObjectWorkflowStep;

            if (ObjectWorkflowStepInfo == null)
                return false;

            // Because of short-circuiting, the SPFStepCompChkListInd flag is read only after the
            // item checks pass.
            if ((ObjectWorkflowStepInfo.CheckListItems != null) && (ObjectWorkflowStepInfo.CheckListItems.Count > 0) &&
                ((IObject)objWorkflowStep).Interfaces["ISPFWorkflowStep"].Properties["SPFStepCompChkListInd"].ToBoolean())
            {

                ReturnValue = true;
            }

            return ReturnValue;

        }

        /// <summary>
        /// Persists user-entered checklist data for one step. It returns quietly, sending nothing,
        /// when the list is null or empty, when the step UID does not resolve, or when the first
        /// item does not resolve. Any exception thrown while attaching files leaves the method
        /// before the request executes, so nothing from that call is sent.
        /// </summary>
        public void SaveWorkflowChecklistItems(List<RENVATECWorkflowChecklistItem> checklistItems, string workflowStepUid)
        {
            if (checklistItems == null || checklistItems.Count == 0)
            {
                return;
            }

            // The step object is needed later as the anchor for file attachments.
            IObject objWorkflowStep = GetObjectByModelUID(new RENVATECWorkflowStep(workflowStepUid), false);

            if (objWorkflowStep == null)
            {
                return;
            }

            // All changes gather in one container and go out through this single request at the
            // end, so items, relationships and files are sent together.
            ServerRequest serverRequest = new ServerRequest(_spfSessionData, "InternalLoader");
            ContainerObjectDictionary serverRequestContainer = new ContainerObjectDictionary(ref _spfSessionData);

            // The first item is used to find the parent checklist, so the list is expected to hold
            // items of a single checklist.
            IObject firstChklistItem = GetObjectByRENVATECModel(checklistItems[0]);

            if (firstChklistItem == null)
            {
                return;
            }

            // The checklist is the End1 side of the checklist-to-item relationship that ends at
            // this item.
            IObject wfChecklist = firstChklistItem.GetEnd2Relationships().GetRel("SPFWrkFlwCheckListCheckListItem").GetEnd1();

            // Captured from the cache before the loop. After the loop it decides whether a
            // completed-by relationship still has to be created.
            IRel ExistingChecklistRel = wfChecklist.GetEnd1Relationships().GetRel("SPFWorkflowStepChkLstCompletedBy", ExpandRelationSource.Cache);


            // An item that cannot be resolved is skipped, and the remaining items are still saved.
            foreach (RENVATECWorkflowChecklistItem wfsChkLstItemRENVATEC in checklistItems)
            {
                IObject wfsChkLstItem = GetObjectByRENVATECModel(wfsChkLstItemRENVATEC);

                if (wfsChkLstItem == null)
                {
                    continue;
                }

                // This relationship is fetched from the server, not the cache. Its OrderValue
                // becomes the item's position in the incoming list: for [A, B, C], B gets 1.
                // IndexOf returns the first match, so a model listed twice gets the position of
                // its first occurrence.
                IRel checklistRel = wfsChkLstItem.GetEnd2Relationships().GetRel("SPFWrkFlwCheckListCheckListItem", ExpandRelationSource.Server);
                checklistRel.Properties["OrderValue"].SetValue(checklistItems.IndexOf(wfsChkLstItemRENVATEC));

                // The relationship is added separately so that the new order is sent along with
                // the item.
                serverRequestContainer.Add(checklistRel.IObject);

                //Only if it is checkbox type, or the user does not intend to has it upload a file
                if (string.IsNullOrEmpty(wfsChkLstItem.Interfaces["ISPFWorkflowStepChkLstItem"].Properties["MMSWFChkLstItemFileUploadExts"]?.ToDisplayString()))
                {
                    //Set the properties of the WfsChecklist Item
                    if ((string.IsNullOrWhiteSpace(wfsChkLstItemRENVATEC.ItemValue) == false))
                    {
                        // This branch runs when no upload extensions are configured; a missing
                        // property gives null through ?. and counts as empty. A blank incoming
                        // value leaves the stored value unchanged.
                        wfsChkLstItem.Interfaces["ISPFObjectWorkflowStepChkLstItem"].Properties["SPFWFSCHKValue"].SetValue(wfsChkLstItemRENVATEC.ItemValue);
                    }
                }
                //File Upload
                else if (wfsChkLstItem.Interfaces["ISPFObjectWorkflowStepChkLstItem"].Properties["SPFWFSCHKValue"] != null &&
                        !wfsChkLstItem.Interfaces["ISPFObjectWorkflowStepChkLstItem"].Properties["SPFWFSCHKValue"].ToDisplayString().Equals(wfsChkLstItemRENVATEC.ItemValue) &&
                        !string.IsNullOrWhiteSpace(wfsChkLstItemRENVATEC.ItemValue))
                {
                    //Set the value of the file upload link - won't get set unless the upload type is file
                    wfsChkLstItem.Interfaces["ISPFObjectWorkflowStepChkLstItem"].Properties["SPFWFSCHKValue"].SetValue(wfsChkLstItemRENVATEC.ItemValue);


                    // In the upload branch, ItemValue is a semicolon-separated list of file paths.
                    // The branch runs only when the value is non-blank and differs from the stored
                    // display string, so resubmitting the same value uploads nothing again. For
                    // "a.pdf;b.pdf;", two files are attached and the trailing empty entry is
                    // skipped.
                    foreach (string fileName in wfsChkLstItemRENVATEC.ItemValue.Split(';'))
                    {
                        if (string.IsNullOrWhiteSpace(fileName))
                            continue;

                        // The returned container holds the file, its relationships and the
                        // workflow item, merged here so they travel in the same request. A path
                        // that does not exist contributes nothing.
                        IObjectDictionary fileToWorkflowObjectDictionary = AttachFileToWorkflowObject(fileName, objWorkflowStep);
                        serverRequestContainer.AddRange(fileToWorkflowObjectDictionary);
                    }
                }

                // Comments are only overwritten when the incoming text is non-blank, so clearing
                // them is not possible through this path.
                if (!string.IsNullOrWhiteSpace(wfsChkLstItemRENVATEC.ItemComments))
                {
                    wfsChkLstItem.Interfaces["ISPFObjectWorkflowStepChkLstItem"].Properties["SPFWFSCHKComments"].SetValue(wfsChkLstItemRENVATEC.ItemComments);
                }

                // The allocation follows the same rule: a blank value keeps what is stored.
                if (!string.IsNullOrWhiteSpace(wfsChkLstItemRENVATEC.ItemAllocatedTo))
                {
                    wfsChkLstItem.Interfaces["ISPFObjectWorkflowStepChkLstItem"].Properties["SPFWFSCHKAllocatedTo"].SetValue(wfsChkLstItemRENVATEC.ItemAllocatedTo);
                }

                // The item is added after all of its properties are set, so the container carries
                // the updated values.
                serverRequestContainer.Add(wfsChkLstItem);
            }

            // The completed-by relationship, with the checklist as End1 and the session user as
            // End2, is created only if none existed before the loop. It is created even when some
            // items were skipped.
            if (ExistingChecklistRel == null)
            {
                serverRequestContainer.Add((Utilities.CreateRel(_spfSessionData, "SPFWorkflowStepChkLstCompletedBy", wfChecklist, _spfSessionData.User.IObject)).IObject);
            }

            // The full node of the container becomes the request body, and one execute call sends
            // it.
            serverRequest.AddQueryElement(serverRequestContainer.GetNode(NodeOutputTypes.Full));
            this.ServerRequestExecute(serverRequest);
        }


        /// <summary>
        /// Attach the checklist file to the workflow object (evid, mrc etc)
        /// </summary>
        /// <param name="fileName">file to upload</param>
        /// <param name="pobjWFStep">IObject of the WorkflowStep</param>
        /// <returns>IObjectDictionary container with the necessary objects to create the file</returns>
        private IObjectDictionary AttachFileToWorkflowObject(string fileName, IObject pobjWFStep)
        {
            // This container is the return value; callers merge it into their own request.
            ContainerObjectDictionary ObjectDictionary = new ContainerObjectDictionary(ref _spfSessionData);

            // A missing file or a null step returns the empty container, so the caller adds
            // nothing for that path.
            if (!File.Exists(fileName) || pobjWFStep == null)
                return ObjectDictionary;

            // Files attach to the workflow item that owns the step, not to the step itself.
            IObject objWorkflowItem = SPFHelper.RENVATECWorkflowManager.GetWorkflowItemByStep(pobjWFStep.Interfaces["ISPFWorkflowStep"] as ISPFWorkflowStep);

            // Only workflow items exposing ISPFFileComposition can hold files. The language is set
            // first so the localized error message uses the session culture.
            if (!objWorkflowItem.Interfaces.Contains("ISPFFileComposition"))
            {
                RENVATECApplication.Current.SetCurrentLanguage(_cultureName);
                throw new SmartQualityException(string.Format(Resources.Dao_CannotUploadFilesForObjectMessage, objWorkflowItem.Name));
            }

            // The workflow item goes into the container, which is then handed to
            // CreateVaultObject.
            ObjectDictionary.Add(objWorkflowItem);

            // The vault is obtained before the file exists, because both the upload and the
            // SPFFileVault relationship below need it.
            IObject vlt = CreateVaultObject(ObjectDictionary);

            FileInfo fileInfo = new FileInfo(fileName);

            FileCreationResult fileCreation = CreateFileObject("RENVATECFile", fileInfo, string.Empty);

            // The file and its file-type relationship object are both added so the file is sent
            // complete.
            ObjectDictionary.Add(fileCreation.File);
            ObjectDictionary.Add(fileCreation.RelFileFileType.IObject);

            ISPFFile spfFile = fileCreation.File.Interfaces["ISPFFile"] as ISPFFile;

            // The upload call is made here, before the composition and vault relationships are
            // built and before the caller sends the container.
            UploadFileToVault(spfFile, vlt);

            // The file is End1 and the workflow item End2, which ties the uploaded file to that
            // item.
            IRel fileCompositionRel = Utilities.CreateRel(_spfSessionData, "SPFFileComposition", spfFile.IObject, objWorkflowItem);
            ObjectDictionary.Add(fileCompositionRel.IObject);

            // Links the file to the vault it was uploaded into.
            IRel fileVaultRel = Utilities.CreateRel(_spfSessionData, "SPFFileVault", spfFile.IObject, vlt);
            ObjectDictionary.Add(fileVaultRel.IObject);

            return ObjectDictionary;
        }
        #endregion Private Methods

        /// <summary>
        /// Lists every object matching "*" under ILanreFenApplication as WorkflowStepApplication
        /// models. With no session, it returns an empty list.
        /// </summary>
        public List<WorkflowStepApplication> GetWorkflowStepApplications()
        {
            var currentMethod = System.Reflection.MethodBase.GetCurrentMethod();
            // The log name combines the reflected type's full name, or an empty string, with the
            // method name through a resource format. It is used for both the enter and exit log
            // entries.
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, currentMethod.ReflectedType != null ? currentMethod.ReflectedType.FullName : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);
            logger.LogEnter(methodName);

            List<WorkflowStepApplication> workflowStepApplication = new List<WorkflowStepApplication>();

            try
            {
                if (_spfSessionData != null)
                {
                    // A wildcard name query over one interface returns all objects that expose it;
                    // this enumerator walks them in whatever order the dictionary gives.
                    IObjectEnumerator objectEnumerator = _spfSessionData.GetObjectsByName("*", "ILanreFenApplication").GetEnumerator();

                    while (objectEnumerator.MoveNext())
                    {
                        IObject spfObject = objectEnumerator.Value;

                        WorkflowStepApplication wsa = new WorkflowStepApplication();
                        // Name, description and UID come from the object's top-level properties
                        // rather than from the interface.
                        wsa.Name = spfObject.Properties["Name"].ToDisplayString();
                        wsa.Description = spfObject.Properties["Description"].ToDisplayString();
                        wsa.UID = spfObject.Properties["UID"].ToDisplayString();
                        // Each optional property is copied only when the interface and property
                        // are present; otherwise the model field keeps its default.
                        if (spfObject.Interfaces.Contains("ILanreFenApplication") && spfObject.Interfaces["ILanreFenApplication"].Properties.Contains("LanreFenApplicationExe"))
                        {
                            wsa.ApplicationExe = spfObject.Interfaces["ILanreFenApplication"].Properties["LanreFenApplicationExe"].ToDisplayString();
                        }
                        if (spfObject.Interfaces.Contains("ILanreFenApplication") && spfObject.Interfaces["ILanreFenApplication"].Properties.Contains("LanreFenApplicationPath"))
                        {
                            wsa.ApplicationPath = spfObject.Interfaces["ILanreFenApplication"].Properties["LanreFenApplicationPath"].ToDisplayString();
                        }
                        if (spfObject.Interfaces.Contains("ILanreFenApplication") && spfObject.Interfaces["ILanreFenApplication"].Properties.Contains("LanreFenApplicationURL"))
                        {
                            wsa.ApplicationURL = spfObject.Interfaces["ILanreFenApplication"].Properties["LanreFenApplicationURL"].ToDisplayString();
                        }
                        workflowStepApplication.Add(wsa);
                    }

                }
            }
            catch (Exception)
            {
                // Exit is logged on the failure path too, and throw; rethrows the original
                // exception with its stack trace.
                logger.LogExit(methodName);
                throw;
            }

            logger.LogExit(methodName);
            return workflowStepApplication;
        }

        /// <summary>
        /// Creates a new LanreFenApplication object, sets its three properties and commits it. The
        /// generated UID is copied back into the passed model so later Update or Delete calls can
        /// find it; if the commit returns null, the UID is left unchanged.
        /// </summary>
        public void Save(WorkflowStepApplication stepApplication)
        {
            System.Type th = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (th != null ? th.FullName : string.Empty), System.Reflection.MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(methodName);

                ContainerObjectDictionary containers = new ContainerObjectDictionary(ref _spfSessionData);
                IObject containerObject = this.CreateObject("LanreFenApplication", stepApplication.Name, stepApplication.Description);

                containerObject.Interfaces["ILanreFenApplication"].Properties["LanreFenApplicationExe"].SetValue(stepApplication.ApplicationExe);
                containerObject.Interfaces["ILanreFenApplication"].Properties["LanreFenApplicationPath"].SetValue(stepApplication.ApplicationPath);
                containerObject.Interfaces["ILanreFenApplication"].Properties["LanreFenApplicationURL"].SetValue(stepApplication.ApplicationURL);

                containers.Add(containerObject);

                // CommitChanges receives the container and the class name; its result supplies the
                // new UID.
                IObject savedEmail = this.CommitChanges(containers, "LanreFenApplication");
                if (savedEmail != null)
                {
                    stepApplication.UID = savedEmail.UID;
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
        /// Looks the object up by the model's UID and overwrites its description and three
        /// properties. The name is not changed, and the object commits on its own.
        /// </summary>
        public void Update(WorkflowStepApplication stepApplication)
        {
            System.Type th = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (th != null ? th.FullName : string.Empty), System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(methodName);
                // The container is typed as its ObjectDictionary base here, which still offers
                // Commit.
                ObjectDictionary ccObjects = new ContainerObjectDictionary(ref _spfSessionData);

                IObject containerObject = this.GetObjectByUID(stepApplication.UID);

                containerObject.Description = stepApplication.Description;
                containerObject.Interfaces["ILanreFenApplication"].Properties["LanreFenApplicationExe"].SetValue(stepApplication.ApplicationExe);
                containerObject.Interfaces["ILanreFenApplication"].Properties["LanreFenApplicationPath"].SetValue(stepApplication.ApplicationPath);
                containerObject.Interfaces["ILanreFenApplication"].Properties["LanreFenApplicationURL"].SetValue(stepApplication.ApplicationURL);

                ccObjects.Add(containerObject);

                ccObjects.Commit();
                logger.LogExit(methodName);
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Removes the application object found by UID; DeleteModel fills the container with the
        /// "Terminated" argument, and the container is then committed.
        /// </summary>
        public void Delete(WorkflowStepApplication stepApplication)
        {
            System.Type th = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (th != null ? th.FullName : string.Empty), System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(methodName);

                ContainerObjectDictionary containers = new ContainerObjectDictionary(ref _spfSessionData);

                IObject containerObject = this.GetObjectByUID(stepApplication.UID);

                DeleteModel(containers, containerObject, "Terminated");

                containers.Commit();
                logger.LogExit(methodName);
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Mirrors GetWorkflowStepApplications for ISPFEmailDef objects, copying subject, body and
        /// reply address only where present.
        /// </summary>
        public List<WorkflowEmailDef> GetWorkflowEmailDefinitions()
        {
            var currentMethod = System.Reflection.MethodBase.GetCurrentMethod();
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, currentMethod.ReflectedType != null ? currentMethod.ReflectedType.FullName : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);
            logger.LogEnter(methodName);

            List<WorkflowEmailDef> workflowEmailDefinitions = new List<WorkflowEmailDef>();

            try
            {
                if (_spfSessionData != null)
                {
                    IObjectEnumerator objectEnumerator = _spfSessionData.GetObjectsByName("*", "ISPFEmailDef").GetEnumerator();

                    while (objectEnumerator.MoveNext())
                    {
                        IObject spfObject = objectEnumerator.Value;

                        WorkflowEmailDef wd = new WorkflowEmailDef();
                        wd.Name = spfObject.Properties["Name"].ToDisplayString();
                        wd.Description = spfObject.Properties["Description"].ToDisplayString();
                        wd.UID = spfObject.Properties["UID"].ToDisplayString();
                        if (spfObject.Interfaces.Contains("ISPFEmailDef") && spfObject.Interfaces["ISPFEmailDef"].Properties.Contains("SPFBodyText"))
                        {
                            wd.BodyText = spfObject.Interfaces["ISPFEmailDef"].Properties["SPFBodyText"].ToDisplayString();
                        }
                        if (spfObject.Interfaces.Contains("ISPFEmailDef") && spfObject.Interfaces["ISPFEmailDef"].Properties.Contains("SPFReplyAddress"))
                        {
                            wd.ReplyAddress = spfObject.Interfaces["ISPFEmailDef"].Properties["SPFReplyAddress"].ToDisplayString();
                        }
                        if (spfObject.Interfaces.Contains("ISPFEmailDef") && spfObject.Interfaces["ISPFEmailDef"].Properties.Contains("SPFSubjectText"))
                        {
                            wd.SubjectText = spfObject.Interfaces["ISPFEmailDef"].Properties["SPFSubjectText"].ToDisplayString();
                        }
                        workflowEmailDefinitions.Add(wd);
                    }

                }
            }
            catch (Exception)
            {
                logger.LogExit(methodName);
                throw;
            }

            logger.LogExit(methodName);
            return workflowEmailDefinitions;
        }

        /// <summary>
        /// Creates an SPFEmailDef object with subject, body and reply address, commits it, and
        /// writes the new UID back into the model when the commit returns an object.
        /// </summary>
        public void Save(WorkflowEmailDef emailDefinition)
        {
            System.Type th = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (th != null ? th.FullName : string.Empty), System.Reflection.MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(methodName);

                ContainerObjectDictionary containers = new ContainerObjectDictionary(ref _spfSessionData);
                IObject containerObject = this.CreateObject("SPFEmailDef", emailDefinition.Name, emailDefinition.Description);

                containerObject.Interfaces["ISPFEmailDef"].Properties["SPFSubjectText"].SetValue(emailDefinition.SubjectText);
                containerObject.Interfaces["ISPFEmailDef"].Properties["SPFBodyText"].SetValue(emailDefinition.BodyText);
                containerObject.Interfaces["ISPFEmailDef"].Properties["SPFReplyAddress"].SetValue(emailDefinition.ReplyAddress);

                containers.Add(containerObject);

                IObject savedEmail = this.CommitChanges(containers, "SPFEmailDef");
                if (savedEmail != null)
                {
                    emailDefinition.UID = savedEmail.UID;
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
        /// Overwrites the description, subject, body and reply address of the email definition
        /// found by UID; its name stays as it was.
        /// </summary>
        public void Update(WorkflowEmailDef emailDefinition)
        {
            System.Type th = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (th != null ? th.FullName : string.Empty), System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(methodName);
                ObjectDictionary ccObjects = new ContainerObjectDictionary(ref _spfSessionData);

                IObject containerObject = this.GetObjectByUID(emailDefinition.UID);

                containerObject.Description = emailDefinition.Description;
                containerObject.Interfaces["ISPFEmailDef"].Properties["SPFSubjectText"].SetValue(emailDefinition.SubjectText);
                containerObject.Interfaces["ISPFEmailDef"].Properties["SPFBodyText"].SetValue(emailDefinition.BodyText);
                containerObject.Interfaces["ISPFEmailDef"].Properties["SPFReplyAddress"].SetValue(emailDefinition.ReplyAddress);

                ccObjects.Add(containerObject);

                ccObjects.Commit();
                logger.LogExit(methodName);
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Deletes the email definition found by UID through DeleteModel with "Terminated", then
        /// commits.
        /// </summary>
        public void Delete(WorkflowEmailDef emailDefinition)
        {
            System.Type th = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (th != null ? th.FullName : string.Empty), System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(methodName);

                ContainerObjectDictionary containers = new ContainerObjectDictionary(ref _spfSessionData);

                IObject containerObject = this.GetObjectByUID(emailDefinition.UID);

                DeleteModel(containers, containerObject, "Terminated");

                containers.Commit();
                logger.LogExit(methodName);
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Lists objects exposing ISPFWorkflowStepChkLstTemplate, so only checklists carrying the
        /// template interface appear. Null enumerator entries are skipped.
        /// </summary>
        public List<WorkflowChecklist> GetWorkflowChecklists()
        {
            var currentMethod = System.Reflection.MethodBase.GetCurrentMethod();
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, currentMethod.ReflectedType != null ? currentMethod.ReflectedType.FullName : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);
            logger.LogEnter(methodName);

            List<WorkflowChecklist> checklistList = new List<WorkflowChecklist>();

            try
            {
                if (_spfSessionData != null)
                {
                    IObjectEnumerator objectEnumerator = _spfSessionData.GetObjectsByName("*", "ISPFWorkflowStepChkLstTemplate").GetEnumerator();

                    while (objectEnumerator.MoveNext())
                    {
                        IObject spfObject = objectEnumerator.Value;

                        if (spfObject != null)
                        {
                            WorkflowChecklist wc = new WorkflowChecklist();
                            wc.Name = spfObject.Properties["Name"].ToDisplayString();
                            wc.Description = spfObject.Properties["Description"].ToDisplayString();
                            wc.UID = spfObject.Properties["UID"].ToDisplayString();
                            checklistList.Add(wc);
                        }
                    }

                }
            }
            catch (Exception)
            {
                logger.LogExit(methodName);
                throw;
            }

            logger.LogExit(methodName);
            return checklistList;
        }

        /// <summary>
        /// Lists every object exposing ISPFWorkflowStepChkLstItem, together with its upload
        /// extensions and the UID of its parent checklist.
        /// </summary>
        public List<WorkflowChecklistItem> GetWorkflowChecklistItems()
        {
            var currentMethod = System.Reflection.MethodBase.GetCurrentMethod();
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, currentMethod.ReflectedType != null ? currentMethod.ReflectedType.FullName : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);
            logger.LogEnter(methodName);

            List<WorkflowChecklistItem> checklistItemList = new List<WorkflowChecklistItem>();

            try
            {
                if (_spfSessionData != null)
                {
                    IObjectDictionary objectDictionary = _spfSessionData.GetObjectsByName("*", "ISPFWorkflowStepChkLstItem");
                    // The checklist-item relationship is expanded once for the whole set before
                    // the loop reads each item's End1 UID.
                    objectDictionary.ExpandRelation("-SPFWrkFlwCheckListCheckListItem", "", null);

                    IObjectEnumerator objectEnumerator = objectDictionary.GetEnumerator();

                    while (objectEnumerator.MoveNext())
                    {
                        IObject spfObject = objectEnumerator.Value;

                        if (spfObject != null)
                        {
                            WorkflowChecklistItem wci = new WorkflowChecklistItem();
                            wci.Name = spfObject.Properties["Name"].ToDisplayString();
                            wci.Description = spfObject.Properties["Description"].ToDisplayString();
                            wci.UID = spfObject.Properties["UID"].ToDisplayString();
                            // FileUploadExtension is set to an empty string when the property is
                            // absent, so callers never receive null from this path.
                            if (spfObject.Interfaces.Contains("ISPFWorkflowStepChkLstItem") && spfObject.Interfaces["ISPFWorkflowStepChkLstItem"].Properties.Contains("MMSWFChkLstItemFileUploadExts"))
                            {
                                wci.FileUploadExtension = spfObject.Interfaces["ISPFWorkflowStepChkLstItem"].Properties["MMSWFChkLstItemFileUploadExts"].ToDisplayString();
                            }
                            else
                            {
                                wci.FileUploadExtension = string.Empty;
                            }
                            // The parent checklist is the End1 side of
                            // SPFWrkFlwCheckListCheckListItem for this item.
                            wci.ChecklistUID = getEnd1UID(spfObject, "SPFWrkFlwCheckListCheckListItem");
                            
                            checklistItemList.Add(wci);
                        }
                    }

                }
            }
            catch (Exception)
            {
                logger.LogExit(methodName);
                throw;
            }

            logger.LogExit(methodName);
            return checklistItemList;
        }

        /// <summary>
        /// Creates an SPFWorkflowStepChkLst object and commits it, writing the new UID back into
        /// the model.
        /// </summary>
        public void Save(WorkflowChecklist checklist)
        {
            System.Type th = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (th != null ? th.FullName : string.Empty), System.Reflection.MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(methodName);

                ContainerObjectDictionary containers = new ContainerObjectDictionary(ref _spfSessionData);
                IObject containerObject = this.CreateObject("SPFWorkflowStepChkLst", checklist.Name, checklist.Description);
                // The template interface is what GetWorkflowChecklists enumerates by, so adding it
                // makes the new checklist appear in that list.
                containerObject.Interfaces.Add("ISPFWorkflowStepChkLstTemplate");

                containers.Add(containerObject);

                IObject savedEmail = this.CommitChanges(containers, "SPFWorkflowStepChkLst");
                if (savedEmail != null)
                {
                    checklist.UID = savedEmail.UID;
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
        /// Only the description of the checklist found by UID is updated and committed.
        /// </summary>
        public void Update(WorkflowChecklist checklist)
        {
            System.Type th = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (th != null ? th.FullName : string.Empty), System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(methodName);
                ObjectDictionary ccObjects = new ContainerObjectDictionary(ref _spfSessionData);

                IObject containerObject = this.GetObjectByUID(checklist.UID);

                containerObject.Description = checklist.Description;

                ccObjects.Add(containerObject);

                ccObjects.Commit();
                logger.LogExit(methodName);
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Deletes the checklist found by UID through DeleteModel with "Terminated", then commits.
        /// </summary>
        public void Delete(WorkflowChecklist checklist)
        {
            System.Type th = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (th != null ? th.FullName : string.Empty), System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(methodName);

                ContainerObjectDictionary containers = new ContainerObjectDictionary(ref _spfSessionData);

                IObject containerObject = this.GetObjectByUID(checklist.UID);

                DeleteModel(containers, containerObject, "Terminated");

                containers.Commit();
                logger.LogExit(methodName);
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Creates checklist items and links each to one parent checklist in a single commit. An
        /// empty list throws after logging, and a null list fails at the Count check.
        /// </summary>
        public void AddChecklistItems(List<WorkflowChecklistItem> checklistItems)
        {
            System.Type th = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat, (th != null ? th.FullName : string.Empty), System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(methodName);

                if (checklistItems.Count == 0)
                {
                    logger.LogInfo("Zero checklistItems to Add");
                    logger.LogExit(methodName);
                    throw new Exception("No checklist items to add.");
                }

                // The parent comes from the first item only, so every item is attached to that
                // checklist whatever its own ChecklistUID holds.
                string ChecklistUID = checklistItems[0].ChecklistUID;
                ContainerObjectDictionary containers = new ContainerObjectDictionary(ref _spfSessionData);

                IObject pnt = GetObjectByUID(ChecklistUID);
                // The parent goes into the container so the new relationships commit alongside it.
                containers.Add(pnt);

                foreach (var item in checklistItems)
                {
                    // Items for which createWorkflowChecklistItem returns null are skipped without
                    // error. A relationship is added only when AddEnd2Relationship returns one.
                    IObject obj = createWorkflowChecklistItem(item);
                    if (obj != null)
                    {
                        containers.Add(obj);
                        IRel newRel = AddEnd2Relationship("SPFWrkFlwCheckListCheckListItem", pnt, obj);
                        if (newRel != null)
                        {
                            containers.Add(newRel.IObject);
                        }
                    }
                }
                // One commit sends the parent, the new items and their relationships together.
                containers.Commit();
                logger.LogExit(methodName);
            }
            catch (Exception ex)
            {
                logger.LogExit(methodName);
                throw;
            }
        }
    }
}
