/*
 * Creates, updates and deletes inspection drawings, plans, task masters and tasks, and reads task
 * masters back for a user or a tool type. Each write builds a ContainerObjectDictionary on the
 * shared session, stages objects, property updates and relationship changes in it, and commits
 * once. A master's tasks hang off it through MESTaskComposition, its plan through
 * MESPlanTaskMaster, and a task's program through MESTaskRoutine. When a plan or program is
 * replaced, the private reset helpers stage the cleanup in the caller's container, so the change
 * and its cleanup commit together.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using RENVATEC.Client.Utils;
using RENVATEC.Factory.Data;
using RENVATECStrings.Properties;
using System.Xml.Serialization;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {

        #region Drawing

        /// <summary>
        /// Create new mes drawing
        /// </summary>
        /// <param name="renvatecModel"></param>
        public void Save(MESDrawing renvatecModel)
        {
            try
            {
                var container = new ContainerObjectDictionary(ref _spfSessionData);
                var objModel = CreateNewObject(container, renvatecModel);
                if (objModel == null)
                {
                    return;
                }

                renvatecModel.CopyTo(objModel);

                // The owning user is found by the user name held on the drawing and becomes the
                // first end of MESUserDrawing, with the new drawing as the second end.
                CreateRelationship(container, "MESUserDrawing", GetObjectByModelName((renvatecModel.RENVATECUserName), new RENVATECUser()), objModel);

                var obj = CommitChanges(container, GetClassName(renvatecModel));
                if (obj != null)
                {
                    renvatecModel.UpdateAfterSave(obj);
                }
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }

        #endregion

        #region Inspection Plan

        /// <summary>
        /// Same create, copy and commit sequence as the drawing save, but a plan is stored with no
        /// relationship to any other object.
        /// </summary>
        public void Save(MESInspectionPlan renvatecModel)
        {
            try
            {
                var container = new ContainerObjectDictionary(ref _spfSessionData);
                var objModel = CreateNewObject(container, renvatecModel);
                if (objModel == null)
                {
                    return;
                }

                renvatecModel.CopyTo(objModel);

                var obj = CommitChanges(container, GetClassName(renvatecModel));
                if (obj != null)
                {
                    renvatecModel.UpdateAfterSave(obj);
                }
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }

        /// <summary>
        /// Queries IMESInspectionPlan objects whose process id, drawing id, product code, revision
        /// and code all equal the plan's values, each passed as an "=" filter string. Returns true
        /// only when a result has class MESInspectionPlan. A null query result, or results of other
        /// classes only, gives false.
        /// </summary>
        public bool IsInspectionPlanExist(MESInspectionPlan plan)
        {
            var query = new QueryRequest(_spfSessionData, false);
            query.AddQueryInterface("IMESInspectionPlan");
            query.AddQueryProperty("MESInspectionPlanProcessId", "=" + plan.MESInspectionPlanProcessId);
            query.AddQueryProperty("MESInspectionPlanDrawingId", "=" + plan.MESInspectionPlanDrawingId);
            query.AddQueryProperty("MESInspectionPlanProductCode", "=" + plan.MESInspectionPlanProductCode);
            query.AddQueryProperty("MESInspectionPlanRevision", "=" + plan.MESInspectionPlanRevision);
            query.AddQueryProperty("MESInspectionPlanCode", "=" + plan.MESInspectionPlanCode);
            var result = query.ExecuteQuery();
            if (result == null)
            {
                return false;
            }

            var enumerator = result.IObjectDictionary.GetEnumerator();
            while (enumerator.MoveNext())
            {
                if (enumerator.Value.ClassDefinitionUID == "MESInspectionPlan")
                {
                    return true;
                }
            }

            return false;
        }

        #endregion

        #region Task

        /// <summary>
        /// Create new object of RENVATEC
        /// </summary>
        /// <param name="renvatecModel"></param>
        public void Save(MESTask renvatecModel)
        {
            try
            {
                var container = new ContainerObjectDictionary(ref _spfSessionData);
                var objModel = CreateNewObject(container, renvatecModel);
                if (objModel == null)
                {
                    return;
                }

                renvatecModel.CopyTo(objModel);

                // The task's master is resolved from the model and made the first end of
                // MESTaskComposition. This is the link that GetAllTasks later follows to collect a
                // master's tasks.
                CreateRelationship(container, "MESTaskComposition", GetObjectByModelUID(renvatecModel.MESTaskMaster, false), objModel);

                var obj = CommitChanges(container, GetClassName(renvatecModel));
                if (obj != null)
                {
                    renvatecModel.UpdateAfterSave(obj);
                }
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }

        /// <summary>
        /// Writes the changed properties of an existing task into a new container and commits that
        /// container directly. Unlike the save path, no UpdateAfterSave follows, so the model is
        /// not refreshed from the server. When the task is not found, nothing is committed.
        /// </summary>
        public void Update(MESTask renvatecModel)
        {
            try
            {
                var container = new ContainerObjectDictionary(ref _spfSessionData);
                var objModel = GetObjectByModelUID(renvatecModel, true);
                if (objModel == null)
                {
                    return;
                }

                UpdateProperties(container, renvatecModel, objModel);

                container.Commit();
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }

        /// <summary>
        /// Deletes the task's server object with the "Terminated" mark, through the same
        /// DeleteModel call that ResetMESTaskMaster makes for every task.
        /// </summary>
        public void Delete(MESTask renvatecModel)
        {
            try
            {
                DeleteModel(GetObjectByModelUID(renvatecModel, false), "Terminated");
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }

        #region Task

        /// <summary>
        /// Loads the first program linked from the task through MESTaskRoutine into
        /// task.RENVATECProgram. When no program is linked, the property is left as it was.
        /// </summary>
        public void SetTaskRoutine(MESTask task)
        {
            var lstPrograms = GetRelationshipEnd2s("MESTaskRoutine", GetObjectByModelUID(task, false), "RENVATECProgram", ExpandRelationSource.End1);
            if (lstPrograms != null)
            {
                var objProgram = lstPrograms.FirstOrDefault();
                if (objProgram != null)
                {
                    task.RENVATECProgram = new RENVATECProgram(objProgram);
                }
            }
        }

        /// <summary>
        /// Follows two relationships: from the task to its current execute records at End1 of
        /// MESExecuteTask, then from each record to the reports at End2 of RENVATECExecuteReport.
        /// Returns null when the task is not found or has no execute records. Otherwise it returns
        /// a list, which is empty when no record has reports. A report linked to two records is
        /// added twice.
        /// </summary>
        public List<RENVATECReport> GetReportsByTask(MESTask task)
        {
            var objTask = GetObjectByModelUID(task, true);
            if (objTask == null)
            {
                return null;
            }

            var lstMESExecuteRecords = GetRelationshipEnd1s("MESExecuteTask", objTask, "RENVATECExecuteRecord", ExpandRelationSource.Today);
            if (lstMESExecuteRecords == null || lstMESExecuteRecords.Count == 0)
            {
                return null;
            }

            var lstRepors = new List<RENVATECReport>();
            foreach (var objMESExecuteRecord in lstMESExecuteRecords)
            {
                var lstReports = GetRelationshipEnd2s("RENVATECExecuteReport", objMESExecuteRecord, "RENVATECReport", ExpandRelationSource.End1);
                if (lstReports != null)
                {
                    foreach (var objReport in lstReports)
                    {
                        lstRepors.Add(new RENVATECReport(objReport));
                    }
                }
            }

            return lstRepors;
        }

        /// <summary>
        /// Ends each RENVATECExecuteReport link to the report; the report object itself is kept. All
        /// links are committed together.
        /// </summary>
        public void RemoveReportFromTask(RENVATECReport report)
        {
            var objReport = GetObjectByModelUID(report, false);
            if (objReport == null)
            {
                return;
            }

            var lstMESExecuteRecords = GetRelationshipEnd1s("RENVATECExecuteReport", objReport, "RENVATECExecuteRecord", ExpandRelationSource.End1);
            if (lstMESExecuteRecords == null || lstMESExecuteRecords.Count == 0)
            {
                return;
            }

            // The container is created only after at least one linking record is found, so a
            // report with no links leaves nothing to commit.
            var container = new ContainerObjectDictionary(ref _spfSessionData);
            foreach (var objExecute in lstMESExecuteRecords)
            {
                DeleteRelationship(container, "RENVATECExecuteReport", objExecute, objReport, "Terminated");
            }
            container.Commit();
        }

        /// <summary>
        /// Stages the termination of every MESExecuteTask link between the task and its execute
        /// records in the caller's container, without committing. The records are the first end and
        /// the task the second. A null container, null task or task with no records stages nothing.
        /// </summary>
        private void DeleteTaskExecuteRecords(ContainerObjectDictionary spfContainer, MESTask task)
        {
            try
            {
                if (spfContainer == null || task == null)
                {
                    return;
                }

                var obj = GetObjectByModelUID(task, false);
                if (obj == null)
                {
                    return;
                }

                var lstMESExecuteRecords = GetRelationshipEnd1s("MESExecuteTask", obj, "RENVATECExecuteRecord", ExpandRelationSource.End1);
                if (lstMESExecuteRecords == null || lstMESExecuteRecords.Count == 0)
                {
                    return;
                }

                foreach (var objExecute in lstMESExecuteRecords)
                {
                    DeleteRelationship(spfContainer, "MESExecuteTask", objExecute, obj, "Terminated");
                }
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }

        /// <summary>
        /// Puts the task back at its start by setting the loop counter to "0" and the status to
        /// "Ready" on the model. It then stages those values onto the server object in the caller's
        /// container, which commits them.
        /// </summary>
        private void ResetTask(ContainerObjectDictionary spfContainer, MESTask task, IObject objTask)
        {
            if (spfContainer == null || task == null || objTask == null)
            {
                return;
            }

            task.MESTaskCurrentLoop = "0";
            task.MESTaskStatus = "Ready";

            UpdateProperties(spfContainer, task, objTask);
        }

        /// <summary>
        /// Stages the termination of every MESTaskRoutine link from the task to its programs in the
        /// caller's container, without committing, so that a reset task is left with no program.
        /// </summary>
        private void DeleteMesTaskRoutine(ContainerObjectDictionary spfContainer, MESTask task)
        {
            try
            {
                if (spfContainer == null || task == null)
                {
                    return;
                }

                var obj = GetObjectByModelUID(task, false);
                if (obj == null)
                {
                    return;
                }

                var lstPrograms = GetRelationshipEnd2s("MESTaskRoutine", obj, "RENVATECProgram", ExpandRelationSource.End1);
                if (lstPrograms == null || lstPrograms.Count == 0)
                {
                    return;
                }

                foreach (var objProgram in lstPrograms)
                {
                    DeleteRelationship(spfContainer, "MESTaskRoutine", obj, objProgram, "Terminated");
                }
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }
        #endregion
        #endregion
        #region RENVATECTaskMaster

        /// <summary>
        /// Creates a task master with only its own properties. Its tasks and plan are linked later
        /// through UpdateTaskInsectionPlan and CreateMESTasksByPlan.
        /// </summary>
        public void Save(MESTaskMaster renvatecModel)
        {
            try
            {
                var container = new ContainerObjectDictionary(ref _spfSessionData);
                var objModel = CreateNewObject(container, renvatecModel);
                if (objModel == null)
                {
                    return;
                }

                renvatecModel.CopyTo(objModel);

                var obj = CommitChanges(container, GetClassName(renvatecModel));
                if (obj != null)
                {
                    renvatecModel.UpdateAfterSave(obj);
                }
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }

        /// <summary>
        /// Same staged update and direct commit as the task update, applied to a master. The model
        /// is not refreshed afterwards.
        /// </summary>
        public void Update(MESTaskMaster renvatecModel)
        {
            try
            {
                var container = new ContainerObjectDictionary(ref _spfSessionData);
                var objModel = GetObjectByModelUID(renvatecModel, true);
                if (objModel == null)
                {
                    return;
                }

                UpdateProperties(container, renvatecModel, objModel);

                container.Commit();
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }

        public void Delete(MESTaskMaster renvatecModel)
        {
            try
            {
                DeleteModel(GetObjectByModelUID(renvatecModel, false), "Terminated");
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }
        #endregion
        #region MESTaskMaster add

        /// <summary>
        /// Is MESTaskMaster installed
        /// </summary>
        /// <returns></returns>
        public bool IsMESTaskInstall()
        {
            // Checks whether the server schema defines a class named MESTaskMaster, by looking it
            // up as an IClassDef. A missing definition gives false.
            var obj = _spfSessionData.GetObjectByName("MESTaskMaster", "IClassDef");
            return obj != null;
        }

        /// <summary>
        /// Get tasks for specified user
        /// </summary>
        /// <param name="user"></param>
        /// <param name="toolType"></param>
        /// <returns></returns>
        public IList<MESTaskMaster> GetMESTaskMastersByUser(RENVATECUser user, string toolType)
        {
            var taskMasters = new List<MESTaskMaster>();

            if (user == null)
            {
                return taskMasters;
            }

            var objUsers = MESGetTasksByUser(user.Name, toolType);
            if (objUsers == null)
            {
                return taskMasters;
            }

            // Each top-level structured object that is a task master becomes a model. Its child
            // plan is attached, with the last one kept if several come back, and its child tasks
            // are added. The master is kept only if it passes the tool type check.
            foreach (StructuredObject structuredObjs in objUsers)
            {
                if (structuredObjs.IObject.ClassDefinitionUID == "MESTaskMaster")
                {
                    var taskMaster = new MESTaskMaster(structuredObjs.IObject) { CurrentToolType = toolType };

                    foreach (StructuredObject objChildren in structuredObjs.Children)
                    {
                        if (objChildren.IObject.ClassDefinitionUID == "MESInspectionPlan")
                        {
                            taskMaster.MESInspectionPlan = new MESInspectionPlan(objChildren.IObject);
                        }
                        else if (objChildren.IObject.ClassDefinitionUID == "MESTask")
                        {
                            taskMaster.MESTasks.Add(new MESTask(objChildren.IObject));
                        }
                    }
                    if (ValidateTaskForTooltype(taskMaster, toolType))
                    {
                        taskMasters.Add(taskMaster);                        
                    }
                }
            }
            // The current task is chosen only after every master is built, and the result is then
            // sorted by creation date.
            foreach (MESTaskMaster taskMaster in taskMasters)
            {
                taskMaster.SetCurrentMESTask();
            }
            return taskMasters.OrderBy(p => p.CreationDate).ToList();
        }

        /// <summary>
        /// Get inspection plans of a task that match the tool type
        /// </summary>
        /// <param name="inspTask"></param>
        /// <param name="toolType"></param>
        /// <returns></returns>
        public List<MESInspectionPlan> GetPlansByTask(MESTaskMaster inspTask, string toolType)
        {
            // Returns null both when the query gives nothing and when it holds no
            // MESInspectionPlan objects. It returns an empty list when plans exist but none lists
            // the tool type. For example, the tool type value "CMM, Laser" matches "Laser" but not
            // "Las".
            var objPlans = MESGetPlansByTask(inspTask.UID);
            if (objPlans == null)
            {
                return null;
            }
                
            List<MESInspectionPlan> lstPlans = null;
            var enumerator = objPlans.GetEnumerator();
            while (enumerator.MoveNext())
            {
                var objPlan = enumerator.Value;
                if (objPlan == null || objPlan.ClassDefinitionUID != "MESInspectionPlan")
                {
                    continue;
                }
                    

                // The list is created on the first plan found, before the tool type test, which is
                // what separates the null and empty results.
                if (lstPlans == null)
                {
                    lstPlans = new List<MESInspectionPlan>();
                }

                var plan = new MESInspectionPlan(objPlan);
                // The match is on a whole trimmed entry of the comma separated tool type list.
                if (plan.MESInspectionPlanToolType.Split(',').Any(t => t.Trim() == toolType))
                {
                    lstPlans.Add(plan);
                }
                
            }
            return lstPlans;
        }

        /// <summary>
        /// Replaces or sets a master's plan. The previous plan's link is staged for termination and
        /// the master's old tasks for deletion, the new link is staged, and all of it commits
        /// together. One task per tool type of the new plan is saved afterwards. Re-sending the
        /// plan already held stages nothing, but the commit still runs.
        /// </summary>
        public void UpdateTaskInsectionPlan(MESTaskMaster taskMaster, MESInspectionPlan plan)
        {
            if (taskMaster == null || plan == null)
            {
                return;
            }

            try
            {
                var container = new ContainerObjectDictionary(ref _spfSessionData);
                var objTaskMaster = GetObjectByModelUID(taskMaster, false);
                if (objTaskMaster == null)
                {
                    return;
                }

                //check plan 
                var isPlanUpdated = ((taskMaster.MESInspectionPlan != null) && (plan != null) && (taskMaster.MESInspectionPlan.UID != plan.UID));
                // The early return makes plan non-null here. With old plan P1 and new plan P2,
                // both flags are true. With no old plan, only isPlanAdded is true. When the UIDs
                // match, both flags are false.
                var isPlanAdded = (((taskMaster.MESInspectionPlan == null) || ((plan != null) && (taskMaster.MESInspectionPlan.UID != plan.UID))));
                if (isPlanUpdated)
                {
                    DeleteRelationship(container, "MESPlanTaskMaster", GetObjectByModelUID(taskMaster.MESInspectionPlan, false), objTaskMaster, "Terminated");
                }

                if (isPlanAdded)
                {
                    CreateRelationship(container, "MESPlanTaskMaster", GetObjectByModelUID(plan, false), objTaskMaster);
                }
                if (isPlanUpdated)
                {
                    ResetMESTaskMaster(container, taskMaster);
                }
                var obj = CommitChanges(container, GetClassName(taskMaster));
                if (obj != null)
                {
                    taskMaster.UpdateAfterSave(obj);
                }
                // The new tasks are saved only after the commit, so the deletion of the old tasks
                // is committed first. MESTasks, which the reset cleared, then holds only the new
                // tasks.
                if (isPlanAdded)
                {
                    CreateMESTasksByPlan(taskMaster, plan);
                }
                taskMaster.MESInspectionPlan = plan;

                // The current task is recomputed once the new tasks are present in MESTasks.
                if (isPlanAdded)
                {
                    taskMaster.SetCurrentMESTask();
                }
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }

        /// <summary>
        /// Swaps the program of the master's current task through MESTaskRoutine, using the same
        /// flag logic as the plan update. When the program changes, the task's execute records and
        /// routines are also reset in the same container. Nothing happens without a current task.
        /// </summary>
        public void UpdateTaskProgram(MESTaskMaster taskMaster, RENVATECProgram program)
        {
            if (taskMaster == null || taskMaster.CurrentMESTask == null || program == null)
            {
                return;
            }

            try
            {
                var container = new ContainerObjectDictionary(ref _spfSessionData);
                var objTaskMaster = GetObjectByModelUID(taskMaster, false);
                if (objTaskMaster == null)
                {
                    return;
                }
                //check plan 
                var isPlanUpdated = ((taskMaster.CurrentMESTask.RENVATECProgram != null) && (program != null) && (taskMaster.CurrentMESTask.RENVATECProgram.UID != program.UID));
                var isPlanAdded = (((taskMaster.CurrentMESTask.RENVATECProgram == null) || ((program != null) && (taskMaster.CurrentMESTask.RENVATECProgram.UID != program.UID))));
                if (isPlanUpdated)
                {
                    DeleteRelationship(container, "MESTaskRoutine", GetObjectByModelUID(taskMaster.CurrentMESTask, false), GetObjectByModelUID(taskMaster.CurrentMESTask.RENVATECProgram, false), "Terminated");
                }

                if (isPlanAdded)
                {
                    CreateRelationship(container, "MESTaskRoutine", GetObjectByModelUID(taskMaster.CurrentMESTask, false), GetObjectByModelUID(program, false));
                }

                if (isPlanUpdated)
                {
                    ResetMESTask(container, taskMaster.CurrentMESTask);
                }

                // The commit is made under the master's class name, although the staged changes
                // concern the current task.
                var obj = CommitChanges(container, GetClassName(taskMaster));
                if (obj != null)
                {
                    taskMaster.UpdateAfterSave(obj);
                }
                taskMaster.CurrentMESTask.RENVATECProgram = program;
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }
       
        // Reset
        private void ResetMESTaskMaster(ContainerObjectDictionary spfContainer, MESTaskMaster taskMaster)
        {
            if (spfContainer == null || taskMaster == null || taskMaster.MESTasks.Count == 0)
            {
                return;
            }

            foreach (var task in taskMaster.MESTasks)
            {
                DeleteModel(spfContainer, GetObjectByRENVATECModel(task), "Terminated");
            }

            taskMaster.MESTasks.Clear();
        }
        /// <summary>
        /// Stages three steps in one container: ending the task's execute record links, ending its
        /// program links, and resetting its loop and status.
        /// </summary>
        private void ResetMESTask(ContainerObjectDictionary spfContainer, MESTask task)
        {
            if (spfContainer == null || task == null)
            {
                return;
            }

            DeleteTaskExecuteRecords(spfContainer, task);
            DeleteMesTaskRoutine(spfContainer, task);
            ResetTask(spfContainer, task, GetObjectByRENVATECModel(task));
        }
        // END
        private void CreateMESTasksByPlan(MESTaskMaster taskMaster, MESInspectionPlan plan)
        {
            if (taskMaster == null || plan == null)
            {
                return;
            }
            var strToolTypes = plan.MESInspectionPlanToolType.Split(',');
            foreach (string toolType in strToolTypes)
            {
                var strToolType = toolType.Trim();
                if (!string.IsNullOrEmpty(strToolType))
                {
                    var task = new MESTask() 
                    { 
                        Name = taskMaster.Name + "_" + strToolType, 
                        MESTaskToolType = strToolType, 
                        MESTaskMaster =  taskMaster 
                    };
                    Save(task);
                    if (!taskMaster.MESTasks.Contains(task))
                    {
                        taskMaster.MESTasks.Add(task);
                    }
                }
            }
        }
        #endregion
        #region Admin
        /// <summary>
        /// Returns every task master on the server, unsorted and with no tool type filter. The tool
        /// type is only stored as CurrentToolType. Each master gets the first plan at End1 of
        /// MESPlanTaskMaster and all tasks at End2 of MESTaskComposition, then its current task is
        /// set.
        /// </summary>
        public IList<MESTaskMaster> GetAllTasks(string toolType)
        {
            List<MESTaskMaster> tasks = new List<MESTaskMaster>();
            var objs = FindRENVATECObjectsByInterface(new MESTaskMaster());
            foreach (IObject obj in objs)
            {
                MESTaskMaster taskMaster = new MESTaskMaster(obj);
                taskMaster.CurrentToolType = toolType;
                var objPlanTasks = GetRelationshipEnd1s("MESPlanTaskMaster",
                    obj, "MESInspectionPlan", ExpandRelationSource.Today);
                if (objPlanTasks != null && objPlanTasks.Count > 0)
                {
                    taskMaster.MESInspectionPlan = new MESInspectionPlan(objPlanTasks[0]);

                }
                var objRelTasks = GetRelationshipEnd2s("MESTaskComposition",
                    obj, "MESTask", ExpandRelationSource.Today);
                foreach (var item in objRelTasks)
                {
                    MESTask task = new MESTask(item);
                    taskMaster.MESTasks.Add(task);
                }
                taskMaster.SetCurrentMESTask();

                tasks.Add(taskMaster);
            }

            return tasks;
        }

        /// <summary>
        /// A null master or an empty tool type fails. A master with no plan passes, because it has
        /// no tasks yet. Otherwise it passes only when one of its tasks has this tool type and a
        /// status other than "Processed". For tool type "CMM", a master whose only CMM task is
        /// Processed is dropped.
        /// </summary>
        private bool ValidateTaskForTooltype(MESTaskMaster taskMaster, string toolType)
        {
            if (taskMaster == null || string.IsNullOrEmpty(toolType))
            {
                return false;
            }
            if (taskMaster.MESInspectionPlan == null)
            {
                return true;
            }
            else
            {
                return taskMaster.MESTasks.FirstOrDefault(p => p.MESTaskToolType == toolType && p.MESTaskStatus != "Processed") != null;
            }
            
        }
        #endregion
    }
}
