/*
 * Implements the workflow side of the data-access class on top of the SPF client schema: report
 * lists of running and finished workflows, step lists for viewing and editing, the current user's
 * task list, and actions on steps and workflows such as claim, complete, reassign, pause or
 * resume, attach and delete. Most public methods take UID strings, resolve them to SPF objects
 * through GetObjectByModelUID, pass those objects to RENVATECWorkflowManager and wrap the results
 * in RENVATEC entity types. The shared _spfSessionData is used by every lookup, and its
 * effectivity settings are switched on to read a workflow as of its termination date and switched
 * back off in finally blocks. Step lists are built by following one first-step link and then each
 * next-step link in turn.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SPF.Client.Schema.Collection;
using RENVATEC.Data.Dal.Entities;
using RENVATEC.Data.SPFHelper;
using RENVATECStrings.Properties;
using SPF.Client.Schema.Interface;
using NLog;
using System.Reflection;
using SPF.Client.Schema;
using SPF.Client.Schema.Model;
using SPF.Client.Administration;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        #region Private methods

        /// <summary>
        /// Checks whether a new subfactory can be added under its parent. It returns false for a
        /// null factory or when the parent's subfactory list comes back null, and true when no
        /// sibling has the same name. Names are compared case-insensitively under the current
        /// culture, so "Line A" and "line a" count as the same name. Every return path writes an
        /// exit log entry, so the enter and exit entries stay paired.
        /// </summary>
        private bool ValidateSubFactory(RENVATECSubFactory factory)
        {
            // Builds the logger prefix from the declaring type's full name and the method name; a
            // null ReflectedType gives an empty type part.
            var tMethodName = MethodBase.GetCurrentMethod().ReflectedType;

            var strlMethodBase = String.Format(Resources.RENVATECLoggerAPIBaseFormat,
                (tMethodName != null ? tMethodName.FullName : string.Empty),
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(strlMethodBase);
                if (factory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory.");
                    logger.LogExit(strlMethodBase);
                    return false;
                }
                // Siblings are looked up by the parent's UID, so the duplicate test covers only
                // subfactories of the same parent.
                var wrkSubFactories = GetSubFactories(factory.ParentFactoryUID);
                if (wrkSubFactories == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] No subfactories found for factory.");
                    logger.LogExit(strlMethodBase);
                    return false;
                }
                if (wrkSubFactories.FirstOrDefault(p =>
                    string.Equals(p.Name, factory.Name, StringComparison.CurrentCultureIgnoreCase))
                    != null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Subfactory already exists.");
                    logger.LogExit(strlMethodBase);
                    // Sets the application language from _cultureName before the localized message
                    // is read from Resources.
                    RENVATECApplication.Current.SetCurrentLanguage(_cultureName);
                    throw new SmartQualityException(Resources.Dao_NameExist);
                }
                logger.LogExit(strlMethodBase);
                return true;
            }
            catch (System.Exception ex)
            {
                // Any exception raised in the try block, including the one thrown above, is logged
                // here and turns into a false result.
                logger.LogError(ex.Message, null);
                logger.LogExit(strlMethodBase);
                return false;
            }
        }
        #endregion

        #region IWorkflow implementation

        /// <summary>
        /// Update Workflow properties.
        /// </summary>
        /// <param name="workflow"></param>
        public void Update(RENVATECWorkflow workflow)
        {
            // A null workflow is ignored without error.
            if (workflow == null)
            {
                return;
            }
            try
            {
                // Property changes are staged in this container, which takes the session by
                // reference, and are written only by the Commit below. Nothing is saved if
                // UpdateProperties throws.
                ContainerObjectDictionary ContainerObjectDict = new ContainerObjectDictionary
                    (ref _spfSessionData);
                IObject workflowObj = GetObjectByModelUID(workflow, false);
                if (workflowObj == null)
                {
                    // When no stored object matches the model UID, the call does nothing, and no
                    // error reaches the caller.
                    return;
                }
                UpdateProperties(ContainerObjectDict, workflow, workflowObj);
                ContainerObjectDict.Commit();
            }
            catch (Exception ex)
            {
                // All failures, including a failed commit, are passed to ThrowException, so this
                // method does not report failure through a return value.
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Update Workflow Step status and comments
        /// </summary>
        /// <param name="workflowStep"></param>
        public void Update(RENVATECWorkflowStep workflowStep)
        {
            // Same flow as the workflow overload, applied to a single step: look up the stored
            // step, copy the changed properties, then commit once.
            if (workflowStep == null)
            {
                return;
            }
            try
            {
                ContainerObjectDictionary ContainerObjectDict = new ContainerObjectDictionary
                    (ref _spfSessionData);
                IObject workflowStepObj = GetObjectByModelUID(workflowStep, false);
                if (workflowStepObj == null)
                {
                    return;
                }
                UpdateProperties(ContainerObjectDict, workflowStep, workflowStepObj);
                ContainerObjectDict.Commit();
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }
        #endregion

        #region Delete a workflow for an object

        /// <summary>
        /// Deletes the workflow on the object named by workflowObjectUid. Both UIDs must be
        /// non-empty or the call does nothing.
        /// </summary>
        public void DeleteWorkflow(string workflowUid, string workflowObjectUid)
        {
            if (String.IsNullOrEmpty(workflowUid) || String.IsNullOrEmpty(workflowObjectUid))
            {
                return;
            }
            IObject spfObj = GetObjectByModelUID(new RENVATECModel(workflowObjectUid));
            if (spfObj != null)
            {
                // Only objects that expose ISPFWorkflowItem can carry a workflow. For any other
                // object, or when no object is found, the call does nothing.
                if (spfObj.Interfaces.Contains("ISPFWorkflowItem"))
                {
                    DeleteWorkflow(spfObj);
                }
            }
        }
        #endregion

        #region Manage workflows (Attach, Complete, Update, Delete)

        /// <summary>
        /// status is the workflow's present state, so this method toggles it. Paused leads to a
        /// resume, and any other value leads to a pause.
        /// </summary>
        public void PauseResumeWorkflow(string workflowUid, string workflowObjectUid, WorkflowStatus status)
        {
            if (String.IsNullOrEmpty(workflowUid) || String.IsNullOrEmpty(workflowObjectUid))
            {
                return;
            }
            IObject spfObj = GetObjectByModelUID(new RENVATECModel(workflowObjectUid));
            if (spfObj != null)
            {
                if (spfObj.Interfaces.Contains("ISPFWorkflowItem"))
                {
                    if (status == WorkflowStatus.Paused)
                    {
                        ResumeObjectWorkflow(spfObj);
                    }
                    else
                    {
                        PauseObjectWorkflow(spfObj);
                    }
                }
            }
        }
        #endregion

        #region Get meta data for report

        /// <summary>
        /// Turns the in-progress report tree into workflow entities. Top-level nodes of class
        /// SPFWorkflow become workflows, and other top-level nodes are skipped. Their children are
        /// steps or the attached item, and grandchildren under a step name the assigned user or
        /// role. Passing false with MinValue dates and an empty name asks the report for unfinished
        /// workflows with no date or name filter.
        /// </summary>
        private List<RENVATECWorkflow> GetInProgressWorkflowsReport()
        {
            List<RENVATECWorkflow> workflows = new List<RENVATECWorkflow>();
            StructuredObjectCollection wfObjStructCol
                = RENVATECGetWorkflowsReport(false, DateTime.MinValue, DateTime.MinValue, string.Empty);
            if (wfObjStructCol == null || wfObjStructCol.Count == 0)
            {
                // An empty or null report gives an empty list, never null.
                return workflows;
            }
            foreach (StructuredObject structObj in wfObjStructCol)
            {
                if (structObj.IObject.ClassDefinitionUID != "SPFWorkflow")
                {
                    continue;
                }
                RENVATECWorkflow workflow = new RENVATECWorkflow(structObj.IObject);
                workflows.Add(workflow);
                foreach (StructuredObject structChildWfItem in structObj.Children)
                {
                    // Reset for each child, so users found under a child that is not a step are
                    // ignored.
                    RENVATECWorkflowStep wflStep = null;
                    if (structChildWfItem.IObject.ClassDefinitionUID == "SPFWorkflowStep")
                    {
                        wflStep = new RENVATECWorkflowStep(structChildWfItem.IObject);
                        workflow.RENVATECWorkflowSteps.Add(wflStep);
                        // The step in Ready status becomes the current step. If several are Ready,
                        // the last one in child order wins.
                        if (wflStep.RENVATECWorkflowStepStatus == WorkflowStepStatus.Ready)
                        {
                            workflow.CurrentRENVATECWorkflowStep = wflStep;
                        }
                    }
                    else if (structChildWfItem.IObject.ClassDefinitionUID.Equals(
                        "SPFDesignDocVersion", StringComparison.Ordinal))
                    {
                        // A design document version is reported through its revision. For example,
                        // a version node shows the name and UID of the revision it belongs to. If
                        // no revision is found, the workflow keeps its earlier object fields.
                        ISPFDocumentRevision wfItemRevision = ((ISPFDocumentVersion)
                            structChildWfItem.IObject.Interfaces["ISPFDocumentVersion"]).
                            GetDocumentRevision();
                        if (wfItemRevision != null)
                        {
                            workflow.RENVATECWorkflowObjectName = wfItemRevision.IObject.Name;
                            workflow.RENVATECWorkflowObjectUid = wfItemRevision.IObject.UID;
                        }
                    }
                    else
                    {
                        // Any other child is taken as the attached item itself. When there are
                        // several such children, the last one sets the name and UID.
                        workflow.RENVATECWorkflowObjectName = structChildWfItem.IObject.Name;
                        workflow.RENVATECWorkflowObjectUid = structChildWfItem.IObject.UID;
                    }
                    // A step can list several users or roles, and each overwrites the name, so the
                    // last one listed is shown.
                    foreach (StructuredObject structWflChild in structChildWfItem.Children)
                    {
                        if (structWflChild.IObject.ClassDefinitionUID == "SPFLoginUser" ||
                            structWflChild.IObject.ClassDefinitionUID == "SPFRole")
                        {
                            if (wflStep != null)
                            {
                                wflStep.RENVATECWorkflowStepUserName = structWflChild.IObject.Name;
                            }
                        }
                    }
                }
            }
            return workflows;
        }

        /// <summary>
        /// Builds the finished-workflow report for the given dates and name. Unlike the in-progress
        /// report, the attached item is not read from the tree. It is fetched for each workflow
        /// through GetWorkflowAttachedObject as of the workflow's termination date, which also
        /// fills in a display type.
        /// </summary>
        private List<RENVATECWorkflow> GetCompletedWorkflowsReport(DateTime startDate, DateTime endDate, string workflowName)
        {
            List<RENVATECWorkflow> workflows = new List<RENVATECWorkflow>();
            StructuredObjectCollection wfObjStructCol
                = RENVATECGetWorkflowsReport(true, startDate, endDate, workflowName);
            if (wfObjStructCol == null || wfObjStructCol.Count == 0)
            {
                return workflows;
            }
            foreach (StructuredObject structObj in wfObjStructCol)
            {
                //Returned object is a workflow structured object
                if (structObj.IObject.ClassDefinitionUID != "SPFWorkflow")
                {
                    continue;
                }
                IObject wflObj = structObj.IObject;
                var workflow = new RENVATECWorkflow(wflObj);
                workflows.Add(workflow);
                // Goes through the effectivity-switching helper, so the item returned is the one
                // linked when the workflow ended.
                IObject wfItem = GetWorkflowAttachedObject(wflObj);
                if (wfItem != null)
                {
                    workflow.RENVATECWorkflowObjectName = wfItem.Name;
                    workflow.RENVATECWorkflowObjectUid = wfItem.UID;
                    workflow.RENVATECWorkflowObjectType = GetWorkflowObjectType(wfItem);
                }
            }
            return workflows;
        }

        /// <summary>
        /// Get workflow object type display text (product revision, inspection plan,
        /// measurement routine or machine).
        /// </summary>
        /// <param name="workflowObject"></param>
        /// <returns>Empty for no object, null for an object of any other class.</returns>
        private string GetWorkflowObjectType(IObject workflowObject)
        {
            if (workflowObject == null)
            {
                return String.Empty;
            }
            string type = null;
            // Classes with no case leave type null, which callers store as the object type
            // unchanged. Both machine and calibration record classes map to the machine text, so a
            // calibration record shows as "machine".
            switch (workflowObject.ClassDefinitionUID)
            {
                case "SPFDesignDocRevision":
                    type = Resources.Client_Product_Revision;
                    break;
                case "RENVATECInspectionPlan":
                    type = Resources.Client_Inspection_Plan;
                    break;
                case "RENVATECProgram":
                    type = Resources.Client_Measurement_Routine;
                    break;
                case "RENVATECMachine":
                case "RENVATECCalibrationRecord":
                    type = Resources.Client_Machine;
                    break;
            }
            return type;
        }
        #endregion

        #region Get results for viewer part

        /// <summary>
        /// Loads the steps of a finished workflow as they stood when it ended. Empty UIDs and
        /// unknown workflows give an empty list.
        /// </summary>
        private List<RENVATECWorkflowStep> GetCompletedWorkflowSteps(string workflowUid)
        {
            List<RENVATECWorkflowStep> workflowSteps = new List<RENVATECWorkflowStep>();
            if (string.IsNullOrEmpty(workflowUid))
            {
                return workflowSteps;
            }
            IObject workflowObj = GetObjectByModelUID(new RENVATECWorkflow(workflowUid));
            if (workflowObj == null)
            {
                return workflowSteps;
            }
            try
            {
                // Effectivity is set on the shared session before the query so relationships are
                // read at the termination date. It must be set before GetWorkflowForView runs, or
                // current links would be returned instead.
                _spfSessionData.ApplyEffectivity = true;
                _spfSessionData.EffectivityDate = workflowObj.TerminationDate;
                workflowSteps = GetWorkflowForView(workflowObj.UID);
            }
            catch (System.Exception ex)
            {
                ThrowException(ex);
            }
            finally
            {
                // Cleared in finally so later queries on the same session are not limited to this
                // date, even when ThrowException rethrows.
                _spfSessionData.ApplyEffectivity = false;
                _spfSessionData.EffectivityDate = null;
            }
            return workflowSteps;
        }

        /// <summary>
        /// Finds the item a workflow was attached to, read at the workflow's termination date. The
        /// session's effectivity is reset afterwards in every case, and the result is null when
        /// nothing is found or the error path does not rethrow.
        /// </summary>
        private IObject GetWorkflowAttachedObject(IObject workflowObject)
        {
            IObject attachedObj = null;
            try
            {
                _spfSessionData.ApplyEffectivity = true;
                _spfSessionData.EffectivityDate = workflowObject.TerminationDate;
                attachedObj = RENVATECWorkflowManager.GetWorkflowItemForWorkflow(workflowObject);
            }
            catch (System.Exception ex)
            {
                ThrowException(ex);
            }
            finally
            {
                _spfSessionData.ApplyEffectivity = false;
                _spfSessionData.EffectivityDate = null;
            }
            return attachedObj;
        }
        /// <summary>
        /// Get workflow results using GOP specific methods.
        /// </summary>
        /// <param name="workflowUid"></param>
        /// <returns></returns>
        private List<RENVATECWorkflowStep> GetWorkflowForView(string workflowUid)
        {
            List<RENVATECWorkflowStep> workflowSteps = new List<RENVATECWorkflowStep>();
            // Calls the overload that takes an object and returns a dictionary. Only the first
            // structure entry is used as the workflow whose steps are listed.
            IObjectDictionary spfObjDic = GetWorkflowForView(GetObjectByRENVATECModel(new RENVATECModel(workflowUid)));
            if (spfObjDic == null || spfObjDic.GetStructure() == null 
                || spfObjDic.GetStructure().Count == 0)
            {
                return workflowSteps;
            }
            return LoadWorkflowDetails(spfObjDic.GetStructure()[0].IObject);
        }
        #endregion

        #region Edit workflow

        /// <summary>
        /// Get workflow for edit
        /// </summary>
        /// <param name="workflowUid"></param>
        /// <returns></returns>
        private List<RENVATECWorkflowStep> GetWorkflowForEdit(string workflowUid)
        {
            // Same shape as the view lookup but uses the edit query. An empty or missing structure
            // gives an empty list.
            List<RENVATECWorkflowStep> workflowSteps = new List<RENVATECWorkflowStep>();
            IObjectDictionary spfObjDic 
                = GetWorkflowForEdit(GetObjectByRENVATECModel(new RENVATECModel(workflowUid)));
            if (spfObjDic == null || spfObjDic.GetStructure() == null 
                || spfObjDic.GetStructure().Count == 0)
            {
                return workflowSteps;
            }
            return LoadWorkflowDetails(spfObjDic.GetStructure()[0].IObject);
        }
        #endregion

        #region Helper methods to parse results for workflow edit/view

        /// <summary>
        /// Lists a workflow's steps in chain order. It starts from the first-step relationship and
        /// then follows each step's next-step link, reading only relationships that the user can
        /// access and that are effective. The result can be empty, and it holds each step at most
        /// once as judged by the entity's equality.
        /// </summary>
        private List<RENVATECWorkflowStep> LoadWorkflowDetails(IObject pobjWorkflow)
        {
            List<RENVATECWorkflowStep> strcutWflStepCol = new List<RENVATECWorkflowStep>();

            IObjectDictionary objDicStep 
                = pobjWorkflow.GetEnd1Relationships().GetRels(
                    "SPFWorkflowFirstStep", 
                    ExpandRelationSource.UserAccessApplyingRelationshipEffectivity).GetEnd2s();
            // With several first steps, sorting by name chooses which one starts the chain,
            // because the loop below handles only one entry.
            if (objDicStep.Count > 1)
            {
                objDicStep.Sort("IObject", "Name");
            }

            IObjectEnumerator objDicEnum = objDicStep.GetEnumerator();
            var visitedStepUids = new HashSet<string>();

            while (objDicEnum.MoveNext())
            {
                ISPFWorkflowStep wflStep 
                    = (ISPFWorkflowStep)objDicEnum.Value.IObject.Interfaces["ISPFWorkflowStep"];
                // CreateRENVATECWorkflowStep returns null for a null step, and null entries are
                // never added.
                var wflStepObj = CreateRENVATECWorkflowStep(wflStep);
                if (wflStep != null)
                {
                    // Records the starting step's UID so a later link back to it ends the walk.
                    visitedStepUids.Add(wflStep.IObject.UID);
                }
                // Contains guards against a step being added twice if the next-step chain revisits
                // one; equality is whatever RENVATECWorkflowStep defines.
                if (wflStepObj != null && !strcutWflStepCol.Contains(wflStepObj))
                {
                    strcutWflStepCol.Add(wflStepObj);
                }

                ISPFWorkflowStep nextWflStep = RENVATECWorkflowManager.GetNextWFStep(wflStep,
                    ExpandRelationSource.UserAccessApplyingRelationshipEffectivity);

                // Follows next-step links until none remains or a step already walked comes back;
                // the Contains check stops duplicates from being listed.
                while (nextWflStep != null && visitedStepUids.Add(nextWflStep.IObject.UID))
                {
                    wflStep = nextWflStep;
                    wflStepObj = CreateRENVATECWorkflowStep(wflStep);
                    if (wflStepObj != null && !strcutWflStepCol.Contains(wflStepObj))
                    {
                        strcutWflStepCol.Add(wflStepObj);
                    }
                    nextWflStep = RENVATECWorkflowManager.GetNextWFStep
                        (wflStep, ExpandRelationSource.UserAccessApplyingRelationshipEffectivity);
                }

                // Leaves the outer loop after the first start step, so at most one chain is
                // walked.
                break;
            }
            return strcutWflStepCol;
        }

        /// <summary>
        /// Create RENVATECWorkflowStep
        /// </summary>
        /// <param name="pobjWFStep"></param>
        /// <returns></returns>
        private RENVATECWorkflowStep CreateRENVATECWorkflowStep(ISPFWorkflowStep pobjWFStep)
        {
            // Returns null for a null step so the callers' null checks can skip it.
            if (pobjWFStep == null)
            {
                return null;
            }
            var wflStepObj = new RENVATECWorkflowStep(pobjWFStep.IObject)
            {
                RENVATECWorkflowStepUserName = RENVATECWorkflowManager.GetAssignTo(pobjWFStep)
            };
            return wflStepObj;
        }
        #endregion

        #region Workflow steps for claim functionalities

        /// <summary>
        ///  Get pending steps for current login user
        /// </summary>
        /// <returns></returns>
        public List<RENVATECWorkflowStep> GetMyWorkflowSteps()
        {
            // Builds the task list of the current user. Each child node under the top-level nodes
            // is turned into a step entity, steps from other factories are dropped, and repeated
            // steps are listed once.
            List<RENVATECWorkflowStep> ouputSteps = new List<RENVATECWorkflowStep>();

            // Expected results to list all Parent steps and Child steps, key step is
            // a parent step.
            var wflObjStructCol = GetWorkflowStepsForLoginUser();
            // Only the children of top-level nodes become tasks; the top-level nodes themselves
            // are never added.
            foreach (StructuredObject structObj in wflObjStructCol.GetStructure())
            {
                foreach (StructuredObject structObjChild in structObj.Children)
                {
                    RENVATECWorkflowStep wflStep = CreateRENVATECWorkflowStepForMyTask(structObjChild.IObject);
                    // Contains uses the entity's equality, so a step reached under two parents is
                    // listed once.
                    if (wflStep != null && !ouputSteps.Contains(wflStep))
                    {
                        ouputSteps.Add(wflStep);
                    }
                }
            }
            return ouputSteps;
        }

        /// <summary>
        /// Create a workflow step object
        /// </summary>
        /// <param name="pobjStep"></param>
        /// <returns></returns>
        private RENVATECWorkflowStep CreateRENVATECWorkflowStepForMyTask(IObject pobjStep)
        {
            // Nodes that are not workflow steps give null and are left out of the task list.
            if (pobjStep == null || !pobjStep.Interfaces.Contains("ISPFWorkflowStep"))
            {
                return null;
            }
            var stepObj = (ISPFWorkflowStep)pobjStep.Interfaces["ISPFWorkflowStep"];
            IObject workflow = RENVATECWorkflowManager.GetWorkflowByStep(stepObj);

            // Factory filter. A workflow with no factory UID is shown in every factory. A workflow
            // whose factory UID differs from the current factory's UID is hidden. For example, a
            // stored value "F2" while the current factory is "F1" returns null.
            if (!String.IsNullOrEmpty(workflow.Interfaces["ISPFWorkflow"].Properties
                ["RENVATECWorkflowFactoryUID"].DisplayValue)
                && workflow.Interfaces["ISPFWorkflow"].Properties
                ["RENVATECWorkflowFactoryUID"].DisplayValue
                != _currentRENVATECFactory.UID)
            {
                return null;
            }
            string sourceObjType = string.Empty;
            string revision = string.Empty;
            string version = string.Empty;
            // The item's class selects the display type and where revision and version come from.
            // Product revisions read the revision from the external product interface only when it
            // is present. Machines and any other class get no revision or version.
            IObject workflowObj = RENVATECWorkflowManager.GetWorkflowItemByStep(stepObj);
            if (workflowObj != null)
            {
                switch (workflowObj.ClassDefinitionUID)
                {
                    case "SPFDesignDocRevision":
                        sourceObjType = Resources.Client_Product_Revision;
                        if (workflowObj.Interfaces.Contains("IMMSExternalProductRevision"))
                        {
                            revision = workflowObj.Interfaces["IMMSExternalProductRevision"]
                                .Properties["ProductRevisionRevision"]
                                .ToDisplayString();
                        }
                        break;
                    case "RENVATECInspectionPlan":
                        sourceObjType = Resources.Client_Inspection_Plan;
                        revision = RENVATECWorkflowManager.GetObjectRevision(workflowObj);
                        version = RENVATECWorkflowManager.GetObjectVersion(workflowObj);
                        break;
                    case "RENVATECProgram":
                        sourceObjType = Resources.Client_Measurement_Routine;
                        revision = RENVATECWorkflowManager.GetObjectRevision(workflowObj);
                        version = RENVATECWorkflowManager.GetObjectVersion(workflowObj);
                        break;
                    case "RENVATECMachine":
                        sourceObjType = Resources.Client_Machine;
                        break;
                    default:
                        break;
                }
            }
            // The step entity is given the parent workflow's name and description together with
            // the item's type and its display label.
            var wflObj = new RENVATECWorkflowStep(pobjStep)
            {
                WorkflowName = workflow.Name,
                WorkflowDescription = workflow.Description,
                SourceObjectType = sourceObjType,
                SourceObjectName = GetWorkflowItemDisplay(workflowObj, revision, version)
            };
            return wflObj;
        }

        /// <summary>
        /// Get Workflow Item display string.
        /// </summary>
        /// <param name="workflowItem"></param>
        /// <param name="workflowItemRevision"></param>
        /// <param name="workflowItemVersion"></param>
        /// <returns></returns>
        private string GetWorkflowItemDisplay(IObject workflowItem, string workflowItemRevision,
            string workflowItemVersion)
        {
            // Builds "name/revision,version" and leaves out empty parts. For example, "Plan1" with
            // "B" and "2" gives "Plan1/B,2", with only "2" gives "Plan1,2", and a null item with
            // "B" gives "/B".
            string workflowItemDislay = workflowItem != null ? workflowItem.Name : string.Empty;
            if (!string.IsNullOrEmpty(workflowItemRevision))
            {
                workflowItemDislay = workflowItemDislay + "/" + workflowItemRevision;
            }
            if (!string.IsNullOrEmpty(workflowItemVersion))
            {
                workflowItemDislay = workflowItemDislay + "," + workflowItemVersion;
            }
            return workflowItemDislay;
        }

        /// <summary>
        /// Get workflow step action for a workflow step.
        /// </summary>
        /// <param name="workflowStepUid"></param>
        /// <returns></returns>
        public IList<RENVATECWorkflowStepAction> SwitchRENVATECWorkflowStepForMyTask(string workflowStepUid)
        {
            IList<RENVATECWorkflowStepAction> actionSteps = new List<RENVATECWorkflowStepAction>();
            if (String.IsNullOrEmpty(workflowStepUid))
            {
                return actionSteps;
            }
            IObject workflowStepObj = GetObjectByModelUID(new RENVATECModel(workflowStepUid));
            if (workflowStepObj == null)
            {
                return actionSteps;
            }

            IObject renvatecStepClass = RENVATECWorkflowManager.GetStepStepClass(workflowStepObj);
            string renvatecStepType = RENVATECWorkflowManager.GetStepClassStepType(renvatecStepClass);

            var reassignWflStepAction = new RENVATECWorkflowStepAction();
            var forwardWflStepAction = new RENVATECWorkflowStepAction();
            // Forward is the default for the first action. Branches below change it to claim or
            // checklist, or leave it as is.
            forwardWflStepAction.ActionType = (int)WorkflowStepActionType.Forward;
            switch (renvatecStepType)
            {
                case "W":          	//work
                    reassignWflStepAction.Enabled = true;
                    forwardWflStepAction.Enabled = true;
                    // Approval steps offer claim or approve on the first button and reject on the
                    // second. Other work steps offer claim or complete on the first and reassign
                    // on the second.
                    if (renvatecStepClass.Name == "Approval")
                    {
                        // If current step need claim before receive
                        if (RENVATECWorkflowManager.StepNeedsClaim(workflowStepObj.IObject))
                        {
                            forwardWflStepAction.ActionType = (int)WorkflowStepActionType.Claim;
                            forwardWflStepAction.ActionText = Resources.Client_WorkflowClaim;
                        }
                        else
                        {
                            forwardWflStepAction.ActionText = Resources.Client_WorkflowApprove;
                        }
                        reassignWflStepAction.ActionType = (int)WorkflowStepActionType.Reject;
                        reassignWflStepAction.ActionText = Resources.Client_WorkflowReject;
                    }
                    else
                    {
                        if (RENVATECWorkflowManager.StepNeedsClaim(workflowStepObj.IObject))
                        {
                            forwardWflStepAction.ActionType = (int)WorkflowStepActionType.Claim;
                            forwardWflStepAction.ActionText = Resources.Client_WorkflowClaim;
                        }
                        else
                        {
                            // A step with a checklist keeps the Complete text but changes the
                            // action type to Checklist, so the caller can collect checklist
                            // answers before the step completes.
                            if (this.HasChecklistForWorkflowStep(workflowStepObj))
                            {
                                forwardWflStepAction.ActionType = (int)WorkflowStepActionType.Checklist;
                            }
                            forwardWflStepAction.ActionText = Resources.Client_WorkflowComplete;
                        }
                        reassignWflStepAction.ActionType = (int)WorkflowStepActionType.Update;
                        reassignWflStepAction.ActionText = Resources.Client_WorkflowReassign;
                    }
                    break;
                case "P":          	//parent workflow
                    // try to deny claim or reassign at/before main work step.
                    reassignWflStepAction.Enabled = false;
                    forwardWflStepAction.Enabled = false;
                    break;
                case "I":          	//information
                    // Information steps only offer Acknowledge, and the action type stays Forward.
                    forwardWflStepAction.Enabled = true;
                    forwardWflStepAction.ActionText = Resources.Client_WorkflowAcknowledge;
                    reassignWflStepAction.Enabled = false;
                    break;
                // Validation-hold and unknown type codes return both actions exactly as
                // constructed, with only the forward action type set.
                case "V":       	//validation hold
                    break;
                default:
                    break;
            }
            actionSteps.Add(forwardWflStepAction);
            actionSteps.Add(reassignWflStepAction);
            return actionSteps;
        }

        /// <summary>
        /// Reassign a workflow step to new users.
        /// </summary>
        /// <param name="workflowStepUid"></param>
        /// <param name="assignToObjectUids"></param>
        public void ReassignWorkflowStep(string workflowStepUid, 
            IList<string> assignToObjectUids)
        {
            // Assigns the step to every given user or object. Each UID is first tried as a user
            // and, if that fails, as a general object, so roles or groups can also be passed. An
            // empty UID list leaves the step unchanged.
            if (String.IsNullOrEmpty(workflowStepUid) || assignToObjectUids.Count == 0)
            {
                return;
            }
            IObjectDictionary userObjDic = new ObjectDictionary(ref _spfSessionData);
            foreach (string objUid in assignToObjectUids)
            {
                IObject user = GetObjectByModelUID(GetUserByUID(objUid));
                if (user == null)
                {
                    user = GetObjectByModelUID(new RENVATECModel(objUid));
                }
                // All recipients are collected first and then handed over in a single reassign
                // call.
                userObjDic.Add(user);
            }
            IObject spfStepObj = GetObjectByModelUID(new RENVATECModel(workflowStepUid));
            RENVATECWorkflowManager.StepReassign(spfStepObj, userObjDic);
        }

        /// <summary>
        /// Complete a workflow step.
        /// </summary>
        /// <param name="workflowStepUid"></param>
        /// <param name="workflowStepActionType"></param>
        /// <param name="pstrComments"></param>
        /// <param name="pstrMsgToNextStep"></param>
        public void PerformWorkflowStep(string workflowStepUid, int workflowStepActionType, 
            string pstrComments, string pstrMsgToNextStep)
        {
            // The integer must be a defined WorkflowActionType value. For example, an undefined
            // number makes the call do nothing instead of failing in the conversion below.
            if (String.IsNullOrEmpty(workflowStepUid) 
                || !Enum.IsDefined(typeof(WorkflowActionType), workflowStepActionType))
            {
                return;
            }
            IObject spfStepObj = GetObjectByModelUID(new RENVATECModel(workflowStepUid));
            // Enum.ToObject turns the checked integer into the enum. The comments and the message
            // for the next step are passed to the manager unchanged.
            RENVATECWorkflowManager.ToDoListStepAction
                ((WorkflowActionType)Enum.ToObject(typeof(WorkflowActionType), workflowStepActionType),
                spfStepObj.IObject, pstrComments, pstrMsgToNextStep);
        }
        #endregion

        #region Workflow for applications/Mate-records

        /// <summary>
        /// Is workflow active
        /// </summary>
        /// <param name="objUid"></param>
        /// <returns></returns>
        public bool IsObjectWorkflowActive(string objUid)
        {
            // Returns false when the object cannot be found, and true only when an active workflow
            // is attached.
            IObject spfObject = GetObjectByModelUID(new RENVATECModel(objUid));
            if (spfObject == null)
            {
                return false;
            }
            return RENVATECWorkflowManager.GetActiveWorkflow(spfObject) != null;
        }

        #region Workflows for edit

        /// <summary>
        /// Get all valid templates for an object
        /// </summary>
        /// <param name="objUid"></param>
        /// <returns></returns>
        public IList<RENVATECWorkflow> GetObjWorkflowTemplates(string objUid)
        {
            // Templates are listed only for objects without an active workflow. When one is
            // running, the list is empty. The result can also be null, because the helper returns
            // null on any error.
            IList<RENVATECWorkflow> wflStepObjs = new List<RENVATECWorkflow>();
            IObject spfObject = GetObjectByModelUID(new RENVATECModel(objUid));
            if (RENVATECWorkflowManager.GetActiveWorkflow(spfObject) == null)
            {
                wflStepObjs = GetObjAttachWorkflowTemplates(spfObject.GetStructure());
            }
            return wflStepObjs;
        }

        /// <summary>
        /// Get all valid templates for an object
        /// </summary>
        /// <param name="objInterface"></param>
        /// <returns></returns>
        public IList<RENVATECWorkflow> GetWorkflowTemplatesForInterface(string objInterface)
        {
            // No factory UID is passed, so the default empty string is used for the template
            // lookup.
            return GetWorkflowsForInterface(_spfSessionData, objInterface);
        }

        /// <summary>
        /// Get workflow's steps for attached workflow.
        /// </summary>
        /// <param name="objUid"></param>
        /// <returns></returns>
        public IList<RENVATECWorkflowStep> GetActiveWorkflowSteps(string objUid)
        {
            // Gives an empty list when the object has no active workflow. Otherwise it passes the
            // active workflow to the overload that takes an object.
            IList<RENVATECWorkflowStep> wflStepObjs = new List<RENVATECWorkflowStep>();
            IObject spfObject = GetObjectByModelUID(new RENVATECModel(objUid));
            IObject workflowObj 
                = RENVATECWorkflowManager.GetActiveWorkflow(spfObject);
            if (workflowObj != null)
            {
                wflStepObjs = GetActiveWorkflowSteps(workflowObj);
            }
            return wflStepObjs;
        }

        private List<RENVATECWorkflow> GetObjAttachWorkflowTemplates(StructuredObject pobjSelectedListItem)
        {
            try
            {
                // The object's interface decides which templates apply, and the lookup uses the
                // session of the selected object.
                var strAssociatedInterface =
                    RENVATECWorkflowManager.GetInterfaceDef(pobjSelectedListItem);
                return GetWorkflowsForInterface
                    (pobjSelectedListItem.IObject.SPFSession, strAssociatedInterface);
            }
            catch (Exception)
            {
            }
            return null;
        }

        private List<RENVATECWorkflow> GetWorkflowsForInterface(
            SPFSession spfSession, string ineterfaceName, string pstrFactoryUID = "")
        {
            try
            {
                var wflStepObjs = new List<RENVATECWorkflow>();
                IObjectDictionary wflSteps = null;
                // An empty interface name skips the lookup, so the result is an empty list rather
                // than null.
                if (!String.IsNullOrEmpty(ineterfaceName))
                {
                    wflSteps = RENVATECWorkflowManager.GetWorkflowsForInterface
                        (spfSession, ineterfaceName, pstrFactoryUID);
                }
                if (wflSteps != null)
                {
                    var iterWflEnum = wflSteps.GetEnumerator();
                    while (iterWflEnum.MoveNext())
                    {
                        // Description, creation date (server time) and creation user are copied
                        // onto the entity in addition to what its constructor reads.
                        var wflObj = new RENVATECWorkflow((iterWflEnum.Value))
                        {
                            Description = iterWflEnum.Value.Description,
                            CreationDate = iterWflEnum.Value.CreationDate.ServerDate,
                            CreationUser = iterWflEnum.Value.CreationUser
                        };
                        wflStepObjs.Add(wflObj);
                    }
                }
                return wflStepObjs;
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// Get WorkflowSteps for a Workflow.
        /// </summary>
        /// <param name="pobjWorkflowItem"></param>
        /// <returns></returns>
        public List<RENVATECWorkflowStep> GetActiveWorkflowSteps(IObject pobjWorkflowItem)
        {
            try
            {
                IObject wflItem = null;
                // A document version is replaced by its revision before the lookup; any other
                // object is used as given. Errors give null.
                if (pobjWorkflowItem.Interfaces.Contains("ISPFDocumentVersion"))
                {
                    wflItem = ((ISPFDocumentVersion)pobjWorkflowItem.Interfaces
                        ["ISPFDocumentVersion"]).GetDocumentRevision().IObject;
                }
                else
                {
                    wflItem = pobjWorkflowItem;
                }
                return ViewActiveWorkflowSteps(wflItem);
            }
            catch (Exception)
            {
            }
            return null;
        }
        /// <summary>
        /// View active workflow steps.
        /// </summary>
        /// <param name="pobjWorkflowItem"></param>
        /// <returns></returns>
        public List<RENVATECWorkflowStep> ViewActiveWorkflowSteps(IObject pobjWorkflowItem)
        {
            List<RENVATECWorkflowStep> strcutWflStepCol = new List<RENVATECWorkflowStep>();
            // Uses the manager's view query for the item. The first structure entry is taken as
            // the workflow whose step chain is listed.
            IObjectDictionary spfObjDic = RENVATECWorkflowManager.GetWorkflowForView(pobjWorkflowItem);
            if (spfObjDic == null || spfObjDic.GetStructure() == null
                || spfObjDic.GetStructure().Count == 0)
            {
                return strcutWflStepCol;
            }
            return LoadWorkflowDetails(spfObjDic.GetStructure()[0].IObject);
        }

        /// <summary>
        /// Attach a selected workflow template to current input object.
        /// </summary>
        /// <param name="objUID"></param>
        /// <param name="workflowTemplateUID"></param>
        /// <param name="stepsReassignToUsers"></param>
        public void AttachWorkflowToObject(string objUID, string workflowTemplateUID, 
            Dictionary<string, string> stepsReassignToUsers)
        {
            try
            {
                IObject objAttached = GetObjectByModelUID(new RENVATECModel(objUID));
                IObject wflTemplateObj = GetObjectByModelUID(new RENVATECWorkflow(workflowTemplateUID));
                // With no step overrides the template is attached as it is. Otherwise an edited
                // copy with the new recipients is attached.
                if (stepsReassignToUsers == null || stepsReassignToUsers.Count == 0)
                {
                    RENVATECWorkflowManager.AttachWorkflow(objAttached, wflTemplateObj);
                }
                else
                {
                    AttachWorkflowToObjectForEdit(objAttached, wflTemplateObj, stepsReassignToUsers);
                }
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Method to attach a workflow to an object with different resource roles
        /// than what is defined in template.
        /// </summary>
        /// <param name="objAttached"></param>
        /// <param name="workflowTemplateObj"></param>
        /// <param name="stepsReassignToUsers"></param>
        private void AttachWorkflowToObjectForEdit
            (IObject objAttached, IObject workflowTemplateObj,
            Dictionary<string, string> stepsReassignToUsers)
        {
            // Starts as null and is passed by reference so the manager can fill it in. It can stay
            // null when every override is skipped.
            ContainerObjectDictionary pobjUpdateResults = null;
            // Each key is a step UID and its value is the UID of the single user who replaces that
            // step's recipients.
            foreach (var stepReassign in stepsReassignToUsers)
            {
                UpdateWorkflowStepReceipients(ref pobjUpdateResults, stepReassign.Key, stepReassign.Value);
            }
            // Recipient changes are made first and then merged into the client copy of the
            // template. The attach must come last so it sees the merged changes.
            IObjectDictionary wflTemplateDic =
                RENVATECWorkflowManager.GetClientModifiedWorkflow(workflowTemplateObj);
            if (null != pobjUpdateResults)
            {
                wflTemplateDic.AddRange(pobjUpdateResults);
            }
            RENVATECWorkflowManager.AttachWorkflowAfterEdit(objAttached, wflTemplateDic);
        }

        /// <summary>
        /// Update workflow step's receipient with new credentials in GOP client templatet.
        /// </summary>
        /// <param name="pobjUpdateResults"></param>
        /// <param name="workflowStepUid"></param>
        /// <param name="receipientUid"></param>
        private void UpdateWorkflowStepReceipients(ref ContainerObjectDictionary
            pobjUpdateResults, string workflowStepUid, string receipientUid)
        {
            // An empty step UID, or a step or user that cannot be found, skips this override
            // silently.
            if (String.IsNullOrEmpty(workflowStepUid))
            {
                return;
            }
            IObject spfWorkflowStepObj = GetObjectByModelUID(new RENVATECWorkflowStep(workflowStepUid));
            if (spfWorkflowStepObj == null)
            {
                return;
            }
            IObject spfUserObj = GetObjectByModelUID(new RENVATECUser(receipientUid));
            if (spfUserObj == null)
            {
                return;
            }
            // The manager takes a list, but exactly one user is given for each step.
            var userObjLst = new List<IObject>();
            userObjLst.Add(spfUserObj);
            RENVATECWorkflowManager.UpdateWorkflowStepReceipients
                (ref pobjUpdateResults,
                spfWorkflowStepObj, userObjLst);
        }
        #endregion
        #endregion

        #region

        /// <summary>
        /// Sign off a correct step bound with GOP client.
        /// </summary>
        /// <param name="workflowStepUid"></param>
        private void SignOffStepFromApplication(string workflowStepUid)
        {
            // Signs off the step through the server's web sign-off, using the current session ID
            // and the fixed application name "RENVATECServer".
            var wflApp = new WebSignOff(_spfConnection.ServerURL, _spfSessionData.SessionID,
                workflowStepUid, "RENVATECServer");
            wflApp.SignOff();
        }
        #endregion

        #region Generic information for workflow

        /// <summary>
        /// Return true of an object attaches in a workflow.
        /// </summary>
        /// <param name="objectUid"></param>
        /// <returns></returns>
        public bool IsObjectInWorkflow(string objectUid)
        {
            IObject spfObject = GetObjectByModelUID(new RENVATECModel(objectUid));
            // Short-circuits so an unknown UID gives false without asking the manager.
            return spfObject != null && RENVATECWorkflowManager.IsObjectInWorkflow(spfObject);
        }

        /// <summary>
        /// Get workflow step application
        /// </summary>
        /// <param name="workflowStepUid"></param>
        /// <returns></returns>
        public LanreFenApplication GetWorkflowStepApplication(string workflowStepUid)
        {
            if (String.IsNullOrEmpty(workflowStepUid))
            {
                return null;
            }
            // Null is returned for an empty UID or when the step has no application.
            IObject spfObj = RENVATECWorkflowManager.GetWorkflowStepApplication(
                GetObjectByModelUID(new RENVATECWorkflowStep(workflowStepUid)));
            return spfObj != null ? new LanreFenApplication(spfObj) : null;
        }

        /// <summary>
        /// Get workflow step application's checklist items.
        /// </summary>
        /// <param name="workflowStepUid"></param>
        /// <returns></returns>
        public List<RENVATECWorkflowChecklistItem> GetWorkflowStepChecklistItems(string workflowStepUid)
        {
            List<RENVATECWorkflowChecklistItem> wflChecklistObjs = new List<RENVATECWorkflowChecklistItem>();
            if (String.IsNullOrEmpty(workflowStepUid))
            {
                return wflChecklistObjs;
            }
            IObject wflStepObj = GetObjectByModelUID(new RENVATECWorkflowStep(workflowStepUid));
            if (wflStepObj == null)
            {
                return wflChecklistObjs;
            }
            // Steps without the object-workflow-step interface give an empty list.
            var workflowStep =
                (ISPFObjectWorkflowStep)wflStepObj.IObject.Interfaces["ISPFObjectWorkflowStep"];
            if (workflowStep == null)
            {
                return wflChecklistObjs;
            }
            // Worked out once for the step and copied to every item, so all items share the same
            // required flag.
            var isRequired = IsChecklistRequiredToComplete(wflStepObj);
            foreach (IObject iItem in workflowStep.CheckListItems)
            {
                RENVATECWorkflowChecklistItem renvatecCheckList = new RENVATECWorkflowChecklistItem(iItem);
                renvatecCheckList.IsRequiredToComplete = isRequired;
                wflChecklistObjs.Add(renvatecCheckList);
            }
            return wflChecklistObjs;
        }
        #endregion
    }
}
