/*
 * Persists and reads plant data on SPF through the shared session `_spfSessionData`: user role
 * assignments on factories, hosts, info notifications, machine calibration task schedules,
 * design-management product lists, pulse hub sensors and sub-factories. Most write methods follow
 * one path. They open a `ContainerObjectDictionary` over the session, create or look up the SPF
 * object for a model, copy or stage the model's properties, add or terminate relationships, and
 * commit the container once. Read methods query by interface or follow relationships from a known
 * object, then wrap each `IObject` found in a model class. `GetProducts()` and sub-factory `Save`
 * both read `_currentRENVATECFactory`, so it must be set before they are called.
 */
using RENVATEC.Data.Models;
using RENVATECStrings.Properties;
using NLog;
using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Reflection;
using System.Xml;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        #region RENVATECFactory with Users Assignment
        
        /// <summary>
        /// Wraps the single role in a one-entry dictionary bound to the session and passes it to
        /// `AssignUserWithRolesInPlant`, which takes a collection of roles. A null user, role or
        /// factory ends the call with an info log entry instead of an exception.
        /// </summary>
        private void AssignUserWithRoleInPlant(IObject pobjUser, IObject pobjRole, IObject pobjFactory)
        {
            // The declaring class and method name fill the shared logger format, so enter and exit
            // entries name where they came from; the same pattern opens each logged method below.
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);

                if (pobjUser == null ||
                    pobjRole == null ||
                    pobjFactory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null user, role, or factory.");
                    logger.LogExit(contextData);
                    return;
                }

                IObjectDictionary rolesDic = new ObjectDictionary(ref _spfSessionData);
                rolesDic.Add(pobjRole);

                //Assigns a user to a factory with role
                AssignUserWithRolesInPlant(pobjUser, rolesDic, pobjFactory);
                logger.LogExit(contextData);
            }
            catch (Exception)
            {
                logger.LogExit(contextData);
                throw;
            }
        }
        
        /// <summary>
        /// Resolves each name to a session object through its interface: the user through
        /// ISPFLoginUser, the role through ISPFRole and the factory through IMMSFactory. It then
        /// delegates to the IObject overload. A name that matches nothing ends the call quietly
        /// after a log entry.
        /// </summary>
        private void AssignUserWithRoleInPlant(string userName, string roleName, string factoryName)
        {
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);

                IObject userObject = _spfSessionData.GetObjectByName(userName, "ISPFLoginUser");
                IObject roleObject = _spfSessionData.GetObjectByName(roleName, "ISPFRole");
                IObject factoryObject = _spfSessionData.GetObjectByName(factoryName, "IMMSFactory");

                if (userObject == null ||
                    roleObject == null ||
                    factoryObject == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null user, role, or factory.");
                    logger.LogExit(contextData);
                    return;
                }

                AssignUserWithRoleInPlant(userObject, roleObject, factoryObject);
                logger.LogExit(contextData);                
            }
            catch (Exception)
            {
                logger.LogExit(contextData);
                throw;
            }
        }

        /// <summary>
        /// Starts at the session user and follows its SPFRoleAssignmentUser relationships to the
        /// role-assignment objects at End1. It expands their SPFRoleAssignmentConfigItem
        /// relationship and keeps only the objects that are factories, each turned into a model by
        /// `CreateRENVATECFactory`. The list keeps the order of the enumerator.
        /// </summary>
        private IList<RENVATECFactory> GetUserAccessibleFactories2()
        {
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);

                List<RENVATECFactory> assignedFactories = new List<RENVATECFactory>();

                // Gets all plant assignments for user
                var rolesEnd2Enum = _spfSessionData.User.IObject.GetEnd2Relationships().GetRels("SPFRoleAssignmentUser", ExpandRelationSource.expand_source_rel_attribute_set).GetEnd1s().ExpandRelation("+SPFRoleAssignmentConfigItem", "", null).GetEnumerator();
                while (rolesEnd2Enum.MoveNext())
                {
                    IObject oRoleAssignment = rolesEnd2Enum.Value;
                    // The class definition UID is compared with the class name of a fresh
                    // `RENVATECFactory`; any other configuration item returned by the expansion is
                    // skipped.
                    if (oRoleAssignment.ClassDefinitionUID == GetClassName(new RENVATECFactory()))
                    {
                        var factory = CreateRENVATECFactory(oRoleAssignment);
                        assignedFactories.Add(factory);
                    }
                }
                logger.LogExit(contextData);
                return assignedFactories;
            }
            catch (Exception)
            {
                logger.LogExit(contextData);
                throw;
            }
        }
        #endregion

        #region RENVATECHost
        /// <summary>
        /// A host with no matching SPF object returns without committing anything. Otherwise
        /// `UpdateProperties` stages the changed values in the container and `Commit` writes them.
        /// Exceptions go to `ThrowException`.
        /// </summary>
        public void Update(RENVATECHost host)
        {
            try
            {
                var saveContainer = new ContainerObjectDictionary(ref _spfSessionData);
                var objHost = GetObjectByModelUID(host);
                if (objHost == null) return;
                UpdateProperties(saveContainer, host, objHost);
                saveContainer.Commit();

            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        /// <summary>
        /// Builds a new list on every call, one `RENVATECHost` per object that carries the host
        /// interface. This method has no catch, so query exceptions reach the caller unchanged.
        /// </summary>
        public IList<RENVATECHost> GetHosts()
        {
            var hosts = new List<RENVATECHost>();
            foreach (var obj in FindRENVATECObjectsByInterface(new RENVATECHost()))
            {
                var tmp = new RENVATECHost(obj);
                hosts.Add(tmp);
            }

            return hosts;
        }
        #endregion

        #region RENVATECInfoNotifyInfoNotify
        /// <summary>
        /// Loads on first read and caches the list in the field; later reads return the same list.
        /// `Save` and `Update` below do not touch this cached list.
        /// </summary>
        public IList<RENVATECInfoNotify> RENVATECInfoNotifyRepository =>
            _renvatecInfoNotifyRepository ?? (_renvatecInfoNotifyRepository = GetInfoNotify());

        /// <summary>
        /// Wraps every object that carries the info-notify interface. Query failures are routed to
        /// `ThrowException`, and the list built so far is returned only if that call returns.
        /// </summary>
        private IList<RENVATECInfoNotify> GetInfoNotify()
        {
            var notifyCollection = new List<RENVATECInfoNotify>();

            try
            {
                foreach (var obj in FindRENVATECObjectsByInterface(new RENVATECInfoNotify()))
                {
                    var tmp = new RENVATECInfoNotify(obj);
                    notifyCollection.Add(tmp);
                }
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return notifyCollection;
        }

        public IList<RENVATECInfoNotify> GetInfoNotifyRecentDays(DateTime startDate, DateTime endDate)
        {
            var notifyCollection = new List<RENVATECInfoNotify>();
            // Both bounds go through `DateTimeToSPFString` so that they match the text form SPF
            // compares in the query filter.
            var startFilter = DateTimeToSPFString(startDate);
            var endFilter = DateTimeToSPFString(endDate);
            var request = new QueryRequest(_spfSessionData, false);
            request.AddQueryInterface("IMMSInfoNotify");
            // Produces a filter of the form `BETWEEN(<start> AND <end>)` on CreationDate, with
            // each bound being the converted date string.
            request.AddQueryProperty("CreationDate", "BETWEEN(" + startFilter + " AND " + endFilter + ")");
            var result = request.ExecuteQuery();
            // A null query result gives null, while a query that matches nothing gives an empty
            // list, so callers must handle both.
            if (result == null)
            {
                return null;
            }

            var objEnumerator = result.IObjectDictionary.GetEnumerator();
            while (objEnumerator.MoveNext())
            {
                var obj = objEnumerator.Value;
                // Only objects that carry IMMSInfoNotify are wrapped; any other object in the
                // result is skipped.
                if (obj.Interfaces.Contains("IMMSInfoNotify"))
                {
                    var tmp = new RENVATECInfoNotify(obj);
                    notifyCollection.Add(tmp);
                }
            }

            return notifyCollection;
        }

        public void Save(RENVATECInfoNotify infoNotify)
        {
            try
            {
                var saveContainer = new ContainerObjectDictionary(ref _spfSessionData);
                // The cast selects the `CreateNewObject` overload that takes the base
                // `RENVATECModel`. A null object returns before `CopyTo`, so nothing is committed.
                var objInfoNotify = CreateNewObject(saveContainer, (RENVATECModel)infoNotify);
                if (objInfoNotify == null) return;
                // `CopyTo` writes the model's values into the new object before `Commit` stores
                // it.
                infoNotify.CopyTo(objInfoNotify);
                saveContainer.Commit();
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        public void Update(RENVATECInfoNotify infoNotify)
        {
            try
            {
                var saveContainer = new ContainerObjectDictionary(ref _spfSessionData);
                // A notification with no existing SPF object returns silently. Otherwise its
                // changed properties are staged and committed in one container.
                var objInfoNotify = GetObjectByModelUID(infoNotify, false);
                if (objInfoNotify == null) return;
                UpdateProperties(saveContainer, infoNotify, objInfoNotify);
                saveContainer.Commit();
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }
        #endregion

        #region MachineCalibrationTaskSchedule
        /// <summary>
        /// Creates the task object, finds the machine by UID and gives the task a default name when
        /// none is set. It copies the machine's Config onto the task and then writes the model into
        /// the object. Four relationships are added: machine to task, task to user, task to role,
        /// and task to workflow template. The container is committed through `CommitChanges`, and
        /// the model is refreshed from the committed object.
        /// </summary>
        public void Save(RENVATECMachineCalibrationTask renvatecScheduler)
        {
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);
                var saveContainer = new ContainerObjectDictionary(ref _spfSessionData);
                var objScheduler = CreateNewObject(saveContainer, renvatecScheduler);
                if (objScheduler == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Could not create SPF container for schedule.");
                    logger.LogExit(contextData);
                    return;
                }

                //Create an obj with MachineID as UID
                IObject objMachine = this.GetObjectByModelUID(new RENVATECMachine(renvatecScheduler.RENVATECMachineUID), false);

                if (String.IsNullOrEmpty(renvatecScheduler.Name))
                {
                    // The default name is "MachineCalibrationTask_", the machine name, "_" and the
                    // local time as yyyy-MM-dd-hhmmss.
                    renvatecScheduler.Name = "MachineCalibrationTask_" + objMachine.Name + "_" + DateTime.Now.ToString("yyyy-MM-dd-hhmmss");
                }

                //Assign the MachineConfig using Machine object
                renvatecScheduler.MachineConfig = objMachine?.Config;
                // `CopyTo` runs after Name and MachineConfig are set, so both values reach the SPF
                // object.
                renvatecScheduler.CopyTo(objScheduler);

                // The machine sits at End1 and the task at End2. `GetMachineCalibrationTask` and
                // `getMachineCalibrationTaskObj` depend on this direction when they read End2 from
                // the machine.
                CreateRelationship(saveContainer, "MachineCalibrationSchedulerTask", objMachine, objScheduler);
                // The user and the role share the same assignee relationship. Readers tell them
                // apart by class definition: SPFLoginUser for the user and SPFRole for the role.
                CreateRelationship(saveContainer, "RENVATECMachineCalibrationAssignee", objScheduler, GetObjectByModelUID(new RENVATECMachine(renvatecScheduler.RENVATECUserUID), false));
                CreateRelationship(saveContainer, "RENVATECMachineCalibrationAssignee", objScheduler, GetObjectByModelUID(new RENVATECMachine(renvatecScheduler.RENVATECRoleUID), false));
                CreateRelationship(saveContainer, "RENVATECMachineCalibrationWorkflowTemplate", objScheduler, GetObjectByModelUID(new RENVATECMachine(renvatecScheduler.WorkflowTemplateUID), false));
                // `CommitChanges` receives the class name and returns the committed object. When
                // it returns null, `UpdateAfterSave` is skipped and the model keeps its pre-save
                // values.
                var committedObj = CommitChanges(saveContainer, GetClassName(renvatecScheduler));
                if (committedObj != null)
                {
                    renvatecScheduler.UpdateAfterSave(committedObj);
                }
                logger.LogExit(contextData);
            }
            catch (Exception ex)
            {
                logger.LogExit(contextData);
                throw ex;
            }
        }

        /// <summary>
        /// Stages the task's property changes, then reconciles each of its three links (user, role,
        /// workflow template) against the model. A link to a different UID is terminated and
        /// replaced, a missing link is created, and an equal UID is left alone. All changes go into
        /// one container, which is written by the single `Commit` at the end.
        /// </summary>
        public void Update(RENVATECMachineCalibrationTask renvatecScheduler)
        {
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);
                var saveContainer = new ContainerObjectDictionary(ref _spfSessionData);
                var objScheduler = GetObjectByModelUID(renvatecScheduler);
                if (objScheduler == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Could not create SPF container for schedule.");
                    logger.LogExit(contextData);
                    return;
                }

                //Create an obj with MachineID as UID
                var objMachine = GetObjectByModelUID(new RENVATECMachine(renvatecScheduler.RENVATECMachineUID), false);

                //Assign the MachineConfig using Machine object
                renvatecScheduler.MachineConfig = objMachine?.Config;

                // MachineConfig is refreshed from the machine just before this call, so it is
                // staged along with the other properties.
                UpdateProperties(saveContainer, renvatecScheduler, objScheduler);

                //User relations update check and update
                string userUID = GetMachineCalibrationTaskUserID(objScheduler);
                if (!String.IsNullOrEmpty(userUID))
                {
                    if (!userUID.Equals(renvatecScheduler.RENVATECUserUID))
                    {
                        DeleteRelationship(saveContainer, "RENVATECMachineCalibrationAssignee", objScheduler, GetObjectByModelUID(new RENVATECMachine(userUID), false), "Terminated");
                        CreateRelationship(saveContainer, "RENVATECMachineCalibrationAssignee", objScheduler, GetObjectByModelUID(new RENVATECMachine(renvatecScheduler.RENVATECUserUID), false));
                    }
                }
                else
                {
                    CreateRelationship(saveContainer, "RENVATECMachineCalibrationAssignee", objScheduler, GetObjectByModelUID(new RENVATECMachine(renvatecScheduler.RENVATECUserUID), false));
                }

                //Role relations update check and update
                string roleUID = GetMachineCalibrationTaskRolesID(objScheduler);
                if (!String.IsNullOrEmpty(roleUID))
                {
                    if (!roleUID.Equals(renvatecScheduler.RENVATECRoleUID))
                    {
                        DeleteRelationship(saveContainer, "RENVATECMachineCalibrationAssignee", objScheduler, GetObjectByModelUID(new RENVATECMachine(roleUID), false), "Terminated");
                        CreateRelationship(saveContainer, "RENVATECMachineCalibrationAssignee", objScheduler, GetObjectByModelUID(new RENVATECMachine(renvatecScheduler.RENVATECRoleUID), false));
                    }
                }
                else
                {
                    CreateRelationship(saveContainer, "RENVATECMachineCalibrationAssignee", objScheduler, GetObjectByModelUID(new RENVATECMachine(renvatecScheduler.RENVATECRoleUID), false));
                }

                //WorkflowTemplate relations update check and update
                string workTemplateUID = GetCalibrationTaskWorkflowTemplate(objScheduler);
                if (!String.IsNullOrEmpty(workTemplateUID))
                {
                    if (!workTemplateUID.Equals(renvatecScheduler.WorkflowTemplateUID))
                    {
                        DeleteRelationship(saveContainer, "RENVATECMachineCalibrationWorkflowTemplate", objScheduler, GetObjectByModelUID(new RENVATECMachine(workTemplateUID), false), "Terminated");
                        CreateRelationship(saveContainer, "RENVATECMachineCalibrationWorkflowTemplate", objScheduler, GetObjectByModelUID(new RENVATECMachine(renvatecScheduler.WorkflowTemplateUID), false));
                    }
                }
                else
                {
                    CreateRelationship(saveContainer, "RENVATECMachineCalibrationWorkflowTemplate", objScheduler, GetObjectByModelUID(new RENVATECMachine(renvatecScheduler.WorkflowTemplateUID), false));
                }

                saveContainer.Commit();
                logger.LogExit(contextData);
            }
            catch (Exception)
            {
                logger.LogExit(contextData);
                throw;
            }
        }

        /// <summary>
        /// A null task is logged and ignored. Otherwise `DeleteModel` removes it with the
        /// "Terminated" label, the same one `Update` uses when it removes relationships.
        /// </summary>
        public void Delete(RENVATECMachineCalibrationTask renvatecScheduler)
        {
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);

                if (renvatecScheduler == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null task.");
                    logger.LogExit(contextData);
                    return;
                }

                DeleteModel(renvatecScheduler, "Terminated");
                logger.LogExit(contextData);
            }
            catch (Exception)
            {
                logger.LogExit(contextData);
                throw;
            }
        }

        /// <summary>
        /// Gives the UID of the SPFWorkflow object at End2 of the workflow-template relationship,
        /// or an empty string when there is none, so callers test the result with `IsNullOrEmpty`.
        /// </summary>
        [SuppressMessage("ReSharper", "MethodNameNotMeaningful")]
        private string GetCalibrationTaskWorkflowTemplate(IObject objMachineCalibrationTask)
        {
            var obj = GetEnd2Object(objMachineCalibrationTask, "RENVATECMachineCalibrationWorkflowTemplate", "SPFWorkflow");
            return obj == null ? String.Empty : obj.UID;
        }

        /// <summary>
        /// Returns every End2 object on the assignee relationship, users and roles together; the
        /// two lookups below filter it by class.
        /// </summary>
        private IObjectDictionary GetMachineCalibrationAssign(IObject objMachineCalibrationTask)
        {
            return GetEnd2Objects(objMachineCalibrationTask, "RENVATECMachineCalibrationAssignee");
        }

        /// <summary>
        /// Returns the UID of the first SPFLoginUser assignee. The result is an empty string when
        /// there are no assignees or none of them is a user; null entries are skipped.
        /// </summary>
        private string GetMachineCalibrationTaskUserID(IObject objMachineCalibrationTask)
        {
            var assign = GetMachineCalibrationAssign(objMachineCalibrationTask);
            if (assign == null) return String.Empty;
            for (var objEnum = assign.GetEnumerator(); objEnum.MoveNext();)
            {
                var obj = objEnum.Value;
                if (obj == null ||
                    obj.ClassDefinitionUID != "SPFLoginUser") continue;

                return obj.UID;
            }

            return String.Empty;
        }

        /// <summary>
        /// Mirrors the user lookup but matches SPFRole, returning the first role UID or an empty
        /// string.
        /// </summary>
        private string GetMachineCalibrationTaskRolesID(IObject objMachineCalibrationTask)
        {
            var assign = GetMachineCalibrationAssign(objMachineCalibrationTask);
            if (assign == null) return String.Empty;
            for (var objEnum = assign.GetEnumerator(); objEnum.MoveNext();)
            {
                var obj = objEnum.Value;
                if (obj == null ||
                    obj.ClassDefinitionUID != "SPFRole") continue;

                return obj.UID;
            }

            return String.Empty;
        }

        /// <summary>
        /// Builds the calibration task model linked to a machine, or null when the UID is empty or
        /// no task is linked. Besides the task's own properties, it fills the workflow templates
        /// available for IMMSCalibrationRecord, the user repository, the task's user roles, the
        /// machine UID, and the assigned user, role and workflow template UIDs.
        /// </summary>
        public RENVATECMachineCalibrationTask GetMachineCalibrationTask(string machineUID)
        {
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);
                IObject objTask = null;
                if (!String.IsNullOrEmpty(machineUID))
                {
                    IObject objMachine = GetObjectByModelUID(new RENVATECMachine(machineUID), false);
                    // `expand_all` asks SPF to expand every relationship source when it fetches
                    // the task.
                    objTask = GetEnd2Object(objMachine, "MachineCalibrationSchedulerTask", "RENVATECMachineCalibrationTask", ExpandRelationSource.expand_all);
                    if (objTask == null)
                    {
                        return null;
                    }

                    var scheduler = new RENVATECMachineCalibrationTask(objTask)
                    {
                        WorkflowTemplates = GetWorkflowsForInterface(_spfSessionData, "IMMSCalibrationRecord", ""),
                        Users = UserRepository
                    };
                    // User roles are looked up by the task's UID, which comes from the task object
                    // the model was built from.
                    scheduler.UserRoles = GetUserRoles(scheduler.UID);

                    if (objTask != null)
                    {
                        scheduler.RENVATECMachineUID = machineUID;
                    }

                    IObjectDictionary assign = GetMachineCalibrationAssign(objTask);
                    if (assign != null)
                    {
                        // This loop, unlike the helper lookups that stop at the first match,
                        // visits every assignee. When several users or roles are linked, the last
                        // one in enumeration order wins.
                        for (IObjectEnumerator objEnum = assign.GetEnumerator(); objEnum.MoveNext();)
                        {
                            IObject obj = objEnum.Value;
                            if (obj != null && obj.ClassDefinitionUID == "SPFRole")
                            {
                                scheduler.RENVATECRoleUID = obj.UID;
                            }
                            else if (obj != null && obj.ClassDefinitionUID == "SPFLoginUser")
                            {
                                scheduler.RENVATECUserUID = obj.UID;
                            }
                        }
                    }

                    string workTemplateUID = GetCalibrationTaskWorkflowTemplate(objTask);
                    // When no template is linked, WorkflowTemplateUID keeps whatever value the
                    // constructor set from the task object.
                    if (!String.IsNullOrEmpty(workTemplateUID))
                    {
                        scheduler.WorkflowTemplateUID = workTemplateUID;
                    }
                    logger.LogExit(contextData);
                    return scheduler;
                }

                return null;
            }
            catch (Exception)
            {
                logger.LogExit(contextData);
                throw;
            }
        }

        /// <summary>
        /// Returns the task object at End2 of the machine's scheduler relationship, or null for an
        /// empty UID. An exception is logged and also turned into null rather than rethrown.
        /// </summary>
        public IObject getMachineCalibrationTaskObj(
            string machineUID,
            ExpandRelationSource ptSource = ExpandRelationSource.expand_source_rel_attribute_set)
        {
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);
                if (!String.IsNullOrEmpty(machineUID))
                {
                    var objMachine = GetObjectByModelUID(new RENVATECMachine(machineUID), false);
                    // No expand source is passed here, so `GetEnd2Object` uses its own default.
                    return GetEnd2Object(objMachine, "MachineCalibrationSchedulerTask", "RENVATECMachineCalibrationTask");
                }

                return null;
            }
            catch (Exception)
            {
                logger.LogExit(contextData);
                return null;
            }
        }

        /// <summary>
        /// True only when a task object is found. An empty UID, a machine with no task, or a failed
        /// lookup all give false.
        /// </summary>
        public bool IsMachineCreatedCalibrationTask(
            string machineUid,
            ExpandRelationSource ptSource = ExpandRelationSource.expand_source_rel_attribute_set) =>
            getMachineCalibrationTaskObj(machineUid, ptSource) != null;

        /// <summary>
        /// Builds an unsaved task with default scheduling values and touches no SPF object.
        /// </summary>
        private RENVATECMachineCalibrationTask CreateNewMachineCalibrationTask()
        {
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);
                var task = new RENVATECMachineCalibrationTask();
                // The name is the type name followed by `DateTime.Now` in its default,
                // culture-dependent text form.
                task.Name = task.GetType().Name + DateTime.Now;
                // The start date is stored in UTC, while the name above uses local time.
                task.RENVATECSchedulerStartDate = DateTime.Now.ToUniversalTime();
                task.RENVATECSchedulerTaskFrequencyUnit = "Days";
                task.RENVATECSchedulerTaskFrequency = 1;
                // An occurrence count of -1 goes together with the "NoEnd" unit; the frequency is
                // one per "Days" unit.
                task.RENVATECSchedulerFrequencyOccurrences = -1;
                task.RENVATECSchedulerFrequencyOccurrencesUnit = "NoEnd";
                logger.LogExit(contextData);
                return task;
            }
            catch (Exception)
            {
                logger.LogExit(contextData);
                throw;
            }
        }
        #endregion

        #region ProductList in Design Management
        public IList<RENVATECPart> GetProducts()
        {
            List<RENVATECPart> l_Products = new List<RENVATECPart>();

            // The products are filtered by the UID of the current factory, so _currentRENVATECFactory
            // must be set before this call.
            IObjectDictionary l_ProductList = this.RENVATECGetProductsFiltered(this._currentRENVATECFactory.UID);//parentid
            // A null product list or a null enumerator gives an empty list, not null.
            if (l_ProductList == null)
                return l_Products;

            IObjectEnumerator l_Objects = l_ProductList.GetEnumerator();
            if (l_Objects == null)
                return l_Products;

            while (l_Objects.MoveNext())
            {
                IObject l_Object = l_Objects.Value;

                // Only design-document masters become parts; versions, revisions and null entries
                // in the filtered list are skipped.
                if (l_Object != null && l_Object.ClassDefinitionUID == "SPFDesignDocMaster")
                {
                    RENVATECPart p = new RENVATECPart(l_Object);
                    l_Products.Add(p);
                }
            }
            return l_Products;
        }

        /// <summary>
        /// Reads the assembly structure for the product and looks only at the direct children of
        /// its first root. Each child that is a design document (version, revision or master) is
        /// resolved to its master and wrapped as a part, so the result holds masters only. A null
        /// structure gives an empty list.
        /// </summary>
        public IList<RENVATECPart> GetProducts(string productId)
        {
            List<RENVATECPart> l_Experics = new List<RENVATECPart>();

            StructuredObjectCollection l_ReadSubstructures = RENVATECGetAssemblyLine(productId);//pid guid
            if (l_ReadSubstructures == null)
                return l_Experics;

            foreach (StructuredObject l_StructObject in l_ReadSubstructures[0].Children)
            {
                if (IsProduct(l_StructObject))
                {
                    ISPFDocumentMaster pObj = GetMaster(l_StructObject.IObject);
                    // The flag is set on the master object before the RENVATECPart is built from it, so
                    // the part sees DynProductHasChild as "True".
                    if (l_StructObject.Children.Count > 0)
                        this.SetHasChildren(pObj.IObject, true);

                    RENVATECPart renvatecPart = new RENVATECPart(pObj.IObject);

                    l_Experics.Add(renvatecPart);
                }
            }
            return l_Experics;
        }

        /// <summary>
        /// Uses an ordinal, case-sensitive test. Example: "SPFDesignDocRevision" gives true, while
        /// "spfdesigndocrevision", an empty class, a null structured object or a null IObject give
        /// false.
        /// </summary>
        private bool IsProduct(StructuredObject i_StructuredObject)
        {
            string className = i_StructuredObject?.IObject?.ClassDefinitionUID;

            return string.IsNullOrEmpty(className) == false
                && ( className.Equals("SPFDesignDocVersion", StringComparison.Ordinal)
                  || className.Equals("SPFDesignDocRevision", StringComparison.Ordinal)
                  || className.Equals("SPFDesignDocMaster", StringComparison.Ordinal));
        }

        /// <summary>
        /// Normalises a document to its master: a version goes through its revision, a revision
        /// asks for its master directly, and a master is returned as is. Any other class gives
        /// null, and so does a version whose revision lookup gives null.
        /// </summary>
        private ISPFDocumentMaster GetMaster(IObject i_Document)
        {
            if (i_Document.ClassDefinitionUID.Equals("SPFDesignDocVersion", StringComparison.Ordinal))
            {
                return ((ISPFDocumentVersion)i_Document.Interfaces["ISPFDocumentVersion"]).GetDocumentRevision()?.GetDocumentMaster();
            }
            else if (i_Document.ClassDefinitionUID.Equals("SPFDesignDocRevision", StringComparison.Ordinal))
            {
                return ((ISPFDocumentRevision)i_Document.Interfaces["ISPFDocumentRevision"]).GetDocumentMaster();
            }
            else if (i_Document.ClassDefinitionUID.Equals("SPFDesignDocMaster", StringComparison.Ordinal))
            {
                return (ISPFDocumentMaster)i_Document.Interfaces["ISPFDocumentMaster"];
            }

            return null;
        }
        /// <summary>
        /// Stores the flag as the string "True" or "False" in the DynProductHasChild property of
        /// the IMMSAssembly interface, so the object must expose that interface.
        /// </summary>
        private void SetHasChildren(IObject i_Product, bool i_HasChildren)
        {
            i_Product.Interfaces["IMMSAssembly"].Properties["DynProductHasChild"].SetValue(i_HasChildren ? "True" : "False");
        }
        #endregion

        #region RENVATECPulse
        /// <summary>
        /// Sends one "RENVATECManageHubData" server request per call, and does nothing when there
        /// is no session. The machine UID comes only from the first hub, so `hubs` must hold at
        /// least one entry. Each selected sensor whose HubUID matches a hub adds one node. Server
        /// failures are turned into exceptions and routed to `ThrowException`.
        /// </summary>
        public void SaveHubs(List<PulseHub> hubs, List<PulseSensor> sensors)
        {
            try
            {
                if (this._spfSessionData != null)
                {
                    ServerRequest request = this._spfSessionData.CreateRequest("RENVATECManageHubData");
                    string machineUID = hubs[0].MachineUID;
                    request.AddQueryElement("MachineUID", machineUID);
                    foreach (PulseHub hub in hubs)
                    {
                        foreach (PulseSensor sensor in sensors)
                        {
                            // Example: hubs H1 and H2 with sensors S1 (H1, selected), S2 (H2, not
                            // selected) and S3 (H1, selected) add two nodes, S1 and S3, both under
                            // hub H1.
                            if (sensor.IsSelected && hub.UID == sensor.HubUID)
                                request.AddQueryElement(this.convertToSensorNode(hub.UID, sensor));
                        }
                    }
                    // Failures are checked only after `Execute`, so the whole request either
                    // succeeds or is reported as one exception.
                    request.Execute();
                    if (request.HasFailures())
                    {
                        throw request.GetFailureException();
                    }
                }
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }
        /// <summary>
        /// Builds one RENVATECPulseSensor element: an IObject child that holds the name, and an
        /// IMMSPulseSensor child that holds the hub id, sensor id, sensor name and sensor type.
        /// </summary>
        private XmlNode convertToSensorNode(string hubUID, PulseSensor sensor)
        {
            // Each call builds its own `XmlDocument`, and the root element is the node returned to
            // the request.
            XmlDocument doc = new XmlDocument();
            XmlElement el = doc.CreateElement("RENVATECPulseSensor");
            doc.AppendChild(el);

            XmlElement objEl = doc.CreateElement("IObject");
            el.AppendChild(objEl);
            // The object name joins the hub UID and the sensor name with a dash, for example hub
            // "H1" and sensor "Temp" give "H1-Temp".
            objEl.SetAttribute("Name", hubUID + "-" + sensor.Name);

            XmlElement iEl = doc.CreateElement("IMMSPulseSensor");
            el.AppendChild(iEl); 
            iEl.SetAttribute("RENVATECPulseHubId", hubUID);
            iEl.SetAttribute("RENVATECPulseSensorId", sensor.UID);
            iEl.SetAttribute("RENVATECPulseSensorName", sensor.Name);
            iEl.SetAttribute("RENVATECPulseSensorType", sensor.SensorType);

            return el;
        }

        #endregion

        #region SubFactory

        /// <summary>
        /// Validates the sub-factory, creates its object and copies the model into it. A picture
        /// file, if given, is uploaded and its name stored. The sub-factory is then linked under
        /// its parent, the container is committed through `CommitChanges`, and the model is
        /// refreshed. A validation failure or a failed object creation returns without committing.
        /// </summary>
        public void Save(RENVATECSubFactory factory)
        {
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);
                if (!ValidateSubFactory(factory))
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to validate subfactory.");
                    logger.LogExit(contextData);
                    return;
                }

                var saveContainer = new ContainerObjectDictionary(ref _spfSessionData);
                var objFactory = CreateNewObject(saveContainer, factory);
                if (objFactory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to create SPF container.");
                    logger.LogExit(contextData);
                    return;
                }
                factory.CopyTo(objFactory);
                if (!string.IsNullOrEmpty(factory.RENVATECSubFactoryPictureFile))
                {
                    // `null` is passed as the previous picture because a new sub-factory has none.
                    // `CopyTo` already ran with the pre-upload value, so the returned name is
                    // written to the object again by `SetRENVATECFactoryPictureFile`.
                    factory.RENVATECSubFactoryPictureFile = UploadPictureFile(factory.FilePath,
                    factory.RENVATECSubFactoryPictureFile, null);
                    factory.SetRENVATECFactoryPictureFile(objFactory);
                }

                // Example: with current factory F1, a ParentFactoryUID that is empty or "F1" links
                // the new sub-factory under F1 through RENVATECFactorySubFactories, while "SF7"
                // links it under sub-factory SF7 through RENVATECSubFactorySubFactories.
                if (string.IsNullOrEmpty(factory.ParentFactoryUID) ||
                    _currentRENVATECFactory.UID == factory.ParentFactoryUID)
                {
                    CreateRelationship(saveContainer, "RENVATECFactorySubFactories",
                        GetObjectByRENVATECModel(_currentRENVATECFactory), objFactory);
                }
                else
                {
                    CreateRelationship(saveContainer, "RENVATECSubFactorySubFactories",
                        GetObjectByModelUID(new RENVATECSubFactory(factory.ParentFactoryUID), false), objFactory);
                }
                // The committed object is looked up by the model's class name; when it is null,
                // `UpdateAfterSave` is skipped.
                var committedObj = CommitChanges(saveContainer, GetClassName(factory));
                if (committedObj != null)
                {
                    factory.UpdateAfterSave(committedObj);
                }
                logger.LogExit(contextData);
            }
            catch (Exception)
            {
                logger.LogExit(contextData);
                throw;
            }
        }

        /// <summary>
        /// Validates the sub-factory, finds its existing object and uploads a new picture only when
        /// the picture-changed flag is set. It stages and commits the property changes, then copies
        /// the updated values into a model rebuilt from the same UID.
        /// </summary>
        public void Update(RENVATECSubFactory factory)
        {
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);
                if (!ValidateSubFactory(factory))
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to validate subfactory.");
                    logger.LogInfo("[LOG INFO RETURN] Null or empty date filter.");
                    logger.LogExit(contextData);
                    return;
                }

                // `subFactory` is a fresh model built only from the UID. Its picture file is
                // passed to `UploadPictureFile` as the previous file name.
                var subFactory = new RENVATECSubFactory(factory.UID);
                if (subFactory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory.");
                    logger.LogExit(contextData);
                    return;
                }

                var saveContainer = new ContainerObjectDictionary(ref _spfSessionData);
                var objFactory = GetObjectByModelUID(factory,false);
                
                if (objFactory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null obj model.");
                    logger.LogExit(contextData);
                    return;
                }
                
                // Without the changed flag, the picture name already in the model is staged as it
                // is and no upload happens.
                if (factory.RENVATECFilePictureChanged)
                {
                    factory.RENVATECSubFactoryPictureFile = UploadPictureFile(factory.FilePath,
                        factory.RENVATECSubFactoryPictureFile, subFactory.RENVATECSubFactoryPictureFile);
                }                               
                
                UpdateProperties(saveContainer, factory, objFactory);
                // `CopyProperties` runs only after a successful `Commit`, so `subFactory` picks up
                // the new values only once they are stored.
                saveContainer.Commit();
                subFactory.CopyProperties(factory);
                logger.LogExit(contextData);
            }
            catch (Exception)
            {
                logger.LogExit(contextData);
                throw;
            }
        }

        /// <summary>
        /// A null sub-factory is logged and ignored. Otherwise `DeleteModel` removes it with the
        /// "Terminated" label, the same one used for calibration tasks.
        /// </summary>
        public void Delete(RENVATECSubFactory factory)
        {
            Type originClass = MethodBase.GetCurrentMethod().ReflectedType;
            var contextData = string.Format(Resources.RENVATECLoggerAPIBaseFormat, originClass?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(contextData);
                if (factory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory.");
                    logger.LogExit(contextData);
                    return;
                }

                DeleteModel(factory, "Terminated");
                logger.LogExit(contextData);
            }
            catch (Exception)
            {
                logger.LogExit(contextData);
                throw;
            }
        }
        #endregion
    }
}
