/*
 * Reads and writes scheduler tasks, machine in-service periods, users, roles and permissions in
 * the SPF object store, and rebuilds per-user utilization figures from returned records. Writes
 * follow one pattern. A new ContainerObjectDictionary is built over the shared _spfSessionData,
 * and an object is created in it or fetched for it. The model's values are copied in and the
 * container is committed, after which Save refreshes the model from the committed object when one
 * comes back. Reads wrap query results or related-object dictionaries into models, keeping only
 * entries of the expected class definition or interface. User lookups share the _userRepository
 * cache, and most methods log entry and exit on every return path and rethrow exceptions
 * unchanged.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using SPF;
using SPF.Client.Administration;
using SPF.Client.Schema.Administration;
using SPF.Client.Schema.ClassDefinition;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using SPF.Client.Schema.Reason;
using SPF.Client.Workflow;
using SPF.Utilities;
using SPF.Logging.Logger;
using RENVATECStrings.Properties;
using RENVATEC.Data.APIData;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        /// <summary>
        /// SetRENVATECUserUtilizations sets user utilization.
        /// </summary>
        /// <param name="users"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        private void SetRENVATECUserUtilizations(List<RENVATECUser> users, DateTime startDate, DateTime endDate)
        {
            // Results come back grouped per user. GetUserByObject maps each top-level record's
            // IObject to a user, and the record's children hold that user's utilization entries. A
            // null or empty result returns at once and leaves every user's list as it was.
            var objectCollection = RENVATECGetUsersUtilization(users, startDate, endDate);
            if (objectCollection == null || objectCollection.Count == 0)
            {
                return;
            }

            foreach (StructuredObject record in objectCollection)
            {
                RENVATECUser loginusr = GetUserByObject(record.IObject);
                // Matching is by UID against the caller's list. A returned record for a user who
                // is not in that list is ignored, and users with no returned record keep whatever
                // utilizations they already had.
                RENVATECUser renvatecUser = users.FirstOrDefault(p => p.UID == loginusr.UID);
                if (renvatecUser != null)
                {
                    // The list is replaced wholesale rather than merged, so afterwards the user
                    // holds only the entries built from this one record.
                    renvatecUser.RENVATECUserUtilizations.Clear();
                    renvatecUser.RENVATECUserUtilizations = GetRENVATECUserUtilizations(record);
                }
            }
        }

        /// <summary>
        /// Builds one RENVATECUserUtilization for each direct child whose class definition is
        /// RENVATECUserUtilization; grandchildren are not visited. A null record, or one without
        /// children, yields an empty list rather than null, so callers can assign the result
        /// directly.
        /// </summary>
        private List<RENVATECUserUtilization> GetRENVATECUserUtilizations(StructuredObject lobjRecordLevel1)
        {
            var userUtilizations = new List<RENVATECUserUtilization>();
            if (lobjRecordLevel1 == null || lobjRecordLevel1.Children == null)
            {
                return userUtilizations;
            }

            foreach (StructuredObject lobjRecordLevel2 in lobjRecordLevel1.Children)
            {
                // Only children of class RENVATECUserUtilization are kept; any other child classes
                // under the record are skipped.
                if (lobjRecordLevel2.IObject.ClassDefinitionUID == "RENVATECUserUtilization")
                {
                    var renvatecUserUtilization = new RENVATECUserUtilization(lobjRecordLevel2.IObject);
                    userUtilizations.Add(renvatecUserUtilization);
                }
            }

            return userUtilizations;
        }

        private RENVATECUserUtilization CreateUtilizationByLoginRecords(RENVATECUser user)
        {
            // Sums two totals over every login record of the user: the login span in seconds and
            // the value GetExecuteRecordTotalTime reports for that record's execute records. The
            // returned utilization has only these two totals assigned.
            double totalTime = 0;
            double totalUserExecuteTime = 0;
            foreach (var item in user.RENVATECLoginKindRecords)
            {
                TimeSpan totalLoginTime = (item.RENVATECLoginKindRecordEndTime - item.RENVATECLoginKindRecordStartTime);
                double time = totalLoginTime.TotalSeconds;
                // A span of zero or negative length adds nothing to the login total, for example
                // one with an unset (MinValue) end. A login from 08:00 to 09:30 adds 5400 seconds,
                // while an end of 07:00 against that start is dropped. The execution total is
                // added whether or not this check passes.
                if (time > 0)
                {
                    totalTime += time;
                }
                // Total Execution time
                totalUserExecuteTime += GetExecuteRecordTotalTime(item.RENVATECExecuteRecords);
            }

            var utilization = new RENVATECUserUtilization
            {
                TotalUserLoginTime = totalTime,
                TotalUserExecuteTime = totalUserExecuteTime,
            };
            return utilization;
        }

        /// <summary>
        /// Saves the program scheduler task.
        /// </summary>
        /// <param name="renvatecScheduler"></param>
        public void Save(RENVATECPartProgramSchedulerTask renvatecScheduler)
        {
            // The log tag is built from the declaring type's full name and the method name through
            // the RENVATECLoggerAPIBaseFormat resource. When ReflectedType is null the type part
            // is empty. The same tag goes to every LogEnter and LogExit in the method, so entry
            // and exit lines pair up.
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                // The container is built for this call only, over the shared session data passed
                // by ref. CreateNewObject adds the task's object to it, and CommitChanges later
                // receives this same instance.
                ContainerObjectDictionary containerObjects = new ContainerObjectDictionary(ref _spfSessionData);
                IObject obj = CreateNewObject(containerObjects, renvatecScheduler);
                // A null object ends the method with only an info log line and no exception, so
                // the caller cannot tell from the call alone whether anything was saved.
                if (obj == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Could not create SPF container for schedule.");
                    logger.LogExit(logEnter);
                    return;
                }

                // Values must be copied onto the container object before CommitChanges, which also
                // receives the class name from GetClassName. UpdateAfterSave runs only when the
                // commit returns an object; on a null result the task model is left as it was
                // before the commit.
                renvatecScheduler.CopyTo(obj);
                IObject lobjNewObject = CommitChanges(containerObjects, GetClassName(renvatecScheduler));
                if (lobjNewObject != null)
                {
                    renvatecScheduler.UpdateAfterSave(lobjNewObject);
                }

                logger.LogExit(logEnter);
            }
            catch (Exception)
            {
                // The catch only writes the matching exit line and rethrows with a bare throw,
                // which keeps the original stack trace. No exception is swallowed here, and the
                // other logged methods use the same shape.
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Updates the RENVATEC scheduler.
        /// </summary>
        /// <param name="renvatecScheduler">The RENVATEC scheduler.</param>
        public void Update(RENVATECPartProgramSchedulerTask renvatecScheduler)
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                ContainerObjectDictionary containerObjects = new ContainerObjectDictionary(ref _spfSessionData);
                // The existing object is fetched with GetObjectByModelUID, passing true here where
                // the in-service and user updates pass false. If nothing comes back the method
                // returns with an info log and makes no change.
                IObject obj = GetObjectByModelUID(renvatecScheduler, true);
                if (obj == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Could not create SPF container for schedule.");
                    logger.LogExit(logEnter);
                    return;
                }

                // UpdateProperties gets the same container that Commit then commits, so both must
                // use this one instance. Unlike Save, the model is not refreshed from the store
                // afterwards.
                UpdateProperties(containerObjects, renvatecScheduler, obj);
                containerObjects.Commit();
                logger.LogExit(logEnter);
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Gets the last program scheduler.
        /// </summary>
        /// <returns></returns>
        public RENVATECPartProgramSchedulerTask GetProgramScheduler()
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                // When at least one task exists this is a pure read. Only when none is found does
                // it build a default task, try to save it and return it, so the first call on an
                // empty store writes one.
                IList<RENVATECPartProgramSchedulerTask> schedulers = GetRENVATECSchedulers();
                if (schedulers == null || schedulers.Count == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] Program schedule is null.");
                    var emptyScheduler = CreateNewProgramSchedulerTask();
                    logger.LogExit(logEnter);
                    return emptyScheduler;
                }

                logger.LogExit(logEnter);
                // With several tasks, the one returned is the last in the order
                // FindRENVATECObjectsByInterface produced, not one picked by date. LastOrDefault
                // cannot give null here because the list is known to be non-empty.
                return schedulers.LastOrDefault();
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }
        /// <summary>
        /// Wraps every object found for the IMMSPartProgramSchedulerTask interface, with an empty
        /// second filter, in a RENVATECPartProgramSchedulerTask, in the order returned. The result
        /// is a list, possibly empty, unless an exception escapes.
        /// </summary>
        private IList<RENVATECPartProgramSchedulerTask> GetRENVATECSchedulers()
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                var resultCollection = new List<RENVATECPartProgramSchedulerTask>();
                var objectCollection = FindRENVATECObjectsByInterface("IMMSPartProgramSchedulerTask", "");
                foreach (IObject obj in objectCollection)
                {
                    var scheduler = new RENVATECPartProgramSchedulerTask(obj);
                    resultCollection.Add(scheduler);
                }

                logger.LogExit(logEnter);
                return resultCollection;
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Creates the new program scheduler task.
        /// </summary>
        /// <returns></returns>
        private RENVATECPartProgramSchedulerTask CreateNewProgramSchedulerTask()
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                var renvatecScheduler = new RENVATECPartProgramSchedulerTask();
                // The name is the type name followed by the current local time formatted with the
                // current culture, so the text of the name depends on the machine's locale. The
                // start date, by contrast, is stored in UTC.
                renvatecScheduler.Name = renvatecScheduler.GetType().Name + DateTime.Now.ToString();
                renvatecScheduler.RENVATECSchedulerStartDate = DateTime.Now.ToUniversalTime();
                // The default schedule repeats every 1 unit of Days, with occurrences set to -1
                // together with the NoEnd unit.
                renvatecScheduler.RENVATECSchedulerTaskFrequencyUnit = "Days";
                renvatecScheduler.RENVATECSchedulerTaskFrequency = 1;
                renvatecScheduler.RENVATECSchedulerFrequencyOccurrences = -1;
                renvatecScheduler.RENVATECSchedulerFrequencyOccurrencesUnit = "NoEnd";

                // The task is saved before it is returned. If Save could not create a container it
                // only logs, and the unsaved task is still returned to the caller.
                Save(renvatecScheduler);

                logger.LogExit(logEnter);
                return renvatecScheduler;
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Saves the specified RENVATEC model.
        /// </summary>
        /// <param name="renvatecModel">The RENVATEC model.</param>
        public void Save(RENVATECInService renvatecModel)
        {
            // Unlike the scheduler and user methods, the in-service methods do not log entry and
            // exit. Any exception is handed to ThrowException.
            try
            {
                ContainerObjectDictionary containerObjects = new ContainerObjectDictionary(ref _spfSessionData);
                IObject obj = CreateNewObject(containerObjects, renvatecModel);
                if (obj == null)
                {
                    return;
                }

                // Both relationships below are added to the same container as the new period, and
                // CommitChanges receives that container. The period, its machine link and its
                // login-record link therefore go into one commit.
                renvatecModel.CopyTo(obj);

                // Create relationship from Machine to machine in service
                CreateRelationship(containerObjects, "RENVATECMachineInService", GetObjectByRENVATECModel(renvatecModel.RENVATECMachine), obj);


                // This second link to the login record is what GetServices(RENVATECLoginKindRecord)
                // follows to find a login's in-service periods.
                CreateRelationship(containerObjects, "RENVATECLoginRecordService", GetObjectByRENVATECModel(renvatecModel.RENVATECLoginKindRecord), obj);

                IObject lobjNewObject = CommitChanges(containerObjects, GetClassName(renvatecModel));
                if (lobjNewObject != null)
                {
                    renvatecModel.UpdateAfterSave(lobjNewObject);
                }
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Updates the specified RENVATEC model.
        /// </summary>
        /// <param name="renvatecModel">The RENVATEC model.</param>
        public void Update(RENVATECInService renvatecModel)
        {
            try
            {
                ContainerObjectDictionary containerObjects = new ContainerObjectDictionary(ref _spfSessionData);
                // When no stored object is found the method returns without an error and changes
                // nothing; the changes are committed only through this method's own container.
                IObject obj = GetObjectByModelUID(renvatecModel, false);
                if(obj == null)
                {
                    return;
                }

                UpdateProperties(containerObjects, renvatecModel, obj);
                containerObjects.Commit();
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }
        /// <summary>
        /// Returns the machine's in-service periods that lie wholly inside the window, in
        /// start-time order: a period counts only if it starts at or after startDate and ends at or
        /// before endDate. For a window of 08:00 to 16:00, periods from 07:30 to 09:00 or from
        /// 15:00 to 17:00 are left out, while 09:00 to 10:00 is kept.
        /// </summary>
        private IList<RENVATECInService> GetServices(RENVATECMachine machine, DateTime startDate, DateTime endDate)
        {
            IList<RENVATECInService> services = new List<RENVATECInService>();

            QueryRequest queryRequest = new QueryRequest(_spfSessionData, false);
            queryRequest.AddQueryInterface("IMMSInService");
            // Both bounds are converted with SPFDate.CreateServer and added to the criteria as
            // server date strings, not as raw DateTime values.
            queryRequest.AddQueryPropertyWithCriteria("IMMSInService", "RENVATECInServiceStartTime", ">=", SPFDate.CreateServer(startDate).ToServerString());
            queryRequest.AddQueryPropertyWithCriteria("IMMSInService", "RENVATECInServiceEndTime", "<=", SPFDate.CreateServer(endDate).ToServerString());
            // The "-" direction walks the RENVATECMachineInService relationship back from the
            // in-service period to the machine, filtered by machine name.
            queryRequest.AddQueryRelDef("RENVATECMachineInService", "-", "Name", machine.Name);
            QueryResult queryResult = queryRequest.ExecuteQuery();

            // A null query result gives an empty list, not null.
            if (queryResult == null)
            {
                return services;
            }
            // Sorting on RENVATECInServiceStartTime before enumerating gives the start-time order
            // that callers receive. Only entries carrying IMMSInService are wrapped, and anything
            // else in the dictionary is skipped.
            queryResult.IObjectDictionary.Sort("IMMSInService", "RENVATECInServiceStartTime");
            IObjectEnumerator objectEnumerator = queryResult.IObjectDictionary.GetEnumerator();

            while (objectEnumerator.MoveNext())
            {
                IObject renvatecObject = objectEnumerator.Value;
                if (renvatecObject.Interfaces.Contains("IMMSInService"))
                {
                    RENVATECInService renvatecModel = new RENVATECInService(renvatecObject);
                    services.Add(renvatecModel);
                }
            }
            return services;
        }

        /// <summary>
        /// Follows RENVATECLoginRecordService from the login record's stored object and returns the
        /// RENVATECInService objects found there that have both times set. It returns null, not an
        /// empty list, when no dictionary comes back, so callers must check for null, as
        /// GetServicesTime does.
        /// </summary>
        private IList<RENVATECInService> GetServices(RENVATECLoginKindRecord loginKindRecord)
        {
            List<RENVATECInService> result = new List<RENVATECInService>();

            try
            {
                var loginRecordObj = GetObjectByRENVATECModel(loginKindRecord);
                // These are the objects at the far end of the RENVATECLoginRecordService link created
                // in Save(RENVATECInService).
                IObjectDictionary objChildDictionary = GetEnd2Objects(loginRecordObj, "RENVATECLoginRecordService", default(ExpandRelationSource));
                if (objChildDictionary == null)
                {
                    return null;
                }

                IObjectEnumerator objEnumerator = objChildDictionary.GetEnumerator();
                while (objEnumerator.MoveNext())
                {
                    IObject obj = objEnumerator.Value;
                    // Null entries and objects of any other class reached through the same
                    // relationship are skipped.
                    if (obj == null || obj.ClassDefinitionUID != "RENVATECInService")
                    {
                        continue;
                    }

                    //Machine service
                    var inService = new RENVATECInService(obj);

                    // Skip services with an unset start or end time.
                    if(inService.RENVATECInServiceStartTime == DateTime.MinValue || inService.RENVATECInServiceEndTime == DateTime.MinValue)
                    {
                        continue;
                    }

                    result.Add(inService);
                }
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }

            return result;
        }

        /// <summary>
        /// Adds up, in seconds, the length of every in-service period linked to each login record,
        /// and skips records for which GetServices returns null. Periods of 09:00–09:45 and
        /// 10:00–10:30 give 2700 + 1800 = 4500 seconds. Periods are neither clipped nor merged, so
        /// overlapping periods are each counted in full.
        /// </summary>
        private double GetServicesTime(IList<RENVATECLoginKindRecord> loginKindRecords)
        {
            double result = 0;
            foreach (RENVATECLoginKindRecord loginRecord in loginKindRecords)
            {
                IList<RENVATECInService> services = GetServices(loginRecord);
                if (services == null)
                {
                    continue;
                }
                foreach (RENVATECInService service in services)
                {
                    if (service.RENVATECInServiceEndTime != DateTime.MinValue && service.RENVATECInServiceStartTime != DateTime.MinValue)
                    {
                        TimeSpan time = (service.RENVATECInServiceEndTime - service.RENVATECInServiceStartTime);
                        result = result + time.TotalSeconds;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Gets the user repository.
        /// </summary>
        public IList<RENVATECUser> UserRepository
        {
            get
            {
                // Nothing is cached in this property. Each read runs GetFactoryUsers for
                // _currentObjFactory again and returns a new list.
                return GetFactoryUsers(_currentObjFactory);
            }
        }

        /// <summary>
        /// Registers the user.
        /// </summary>
        /// <param name="user">The RENVATEC user.</param>
        public void Save(RENVATECUser user)
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                // A user who fails ValidateUser is not saved, and the caller gets no error, only
                // an info log line.
                if (!ValidateUser(user))
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to validate user.");
                    logger.LogExit(logEnter);
                    return;
                }
                
                ContainerObjectDictionary containerObjects = new ContainerObjectDictionary(ref _spfSessionData);
                IObject obj = CreateNewObject(containerObjects, user, user.SPFLoginName);
                if (obj == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to create container for user.");
                    logger.LogExit(logEnter);
                    return;
                }

                // Name is set to the login name, the same value that was passed to
                // CreateNewObject, so Name and SPFLoginName match on a saved user.
                user.Name = user.SPFLoginName;
                // The picture is uploaded only when a picture file name is set, using FilePath as
                // the source. The field is then overwritten with whatever UploadPictureFile
                // returns. Null is passed as the third argument, where Update passes the user's
                // previous picture.
                if (!string.IsNullOrEmpty(user.RENVATECUserPictureFile))
                {
                    user.RENVATECUserPictureFile = UploadPictureFile(user.FilePath, user.RENVATECUserPictureFile, null);
                }

                user.CopyTo(obj);
                // The roles from CreateDefaulUserRoles are attached in the same container under
                // _spfSessionData.ConfigurationTop. They must be added before CommitChanges, which
                // is the only commit of this container.
                AssignUserWithRolesInPlant(containerObjects, obj, CreateDefaulUserRoles(user), _spfSessionData.ConfigurationTop, true);

                IObject lobjNewObject = CommitChanges(containerObjects, GetClassName(user));
                if (lobjNewObject != null)
                {
                    user.UpdateAfterSave(lobjNewObject);
                }
                
                // AddUserToRepository runs whether or not CommitChanges returned an object and
                // UpdateAfterSave ran.
                AddUserToRepository(user);
                logger.LogExit(logEnter);
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Updates the user.
        /// </summary>
        /// <param name="user">The RENVATEC user.</param>
        public void Update(RENVATECUser user)
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                if (!ValidateUser(user))
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to validate user.");
                    logger.LogExit(logEnter);
                    return;
                }
                
                // The earlier copy of the user, lastUser, is needed to compare passwords, to pass
                // the old picture to the upload and to supply the permissions at the end. Without
                // it, the update returns and changes nothing.
                RENVATECUser lastUser = GetUserByUID(user.UID);
                if (lastUser == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to get user by UID.");
                    logger.LogExit(logEnter);
                    return;
                }

                ContainerObjectDictionary containerObjects = new ContainerObjectDictionary(ref _spfSessionData);
                IObject obj = GetObjectByModelUID(user, false);
                if (obj == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to create obj model by UID.");
                    logger.LogExit(logEnter);
                    return;
                }

                user.Name = user.SPFLoginName;
                // The incoming password counts as new only when it differs from lastUser's value.
                // An unchanged value, such as a stored hash sent back as it is, is kept. A
                // different value is replaced by its hash and stamped with the current UTC time.
                // The hash is computed in both cases but used only in the second.
                var passwd = SecurityUtilities.CreateHashFromPassword(user.SPFPassword);
                if (!String.Equals(lastUser.SPFPassword, user.SPFPassword))
                {
                    user.SPFPassword = passwd;
                    user.SPFLastPasswordUpdate = DateTime.UtcNow;
                }

                // The picture is uploaded only when the model flags it as changed. The previous
                // file name from lastUser is passed along with the new one.
                if (user.RENVATECFilePictureChanged)
                {
                    user.RENVATECUserPictureFile = UploadPictureFile(user.FilePath, user.RENVATECUserPictureFile, lastUser.RENVATECUserPictureFile);
                }

                // The password hash and the uploaded file name are already in user when it is
                // passed to UpdateProperties. The commit that follows uses the same container.
                UpdateProperties(containerObjects, user, obj);
                containerObjects.Commit();

                // This and the permissions hand-over run only after Commit returns. If Commit
                // throws, both are skipped.
                lastUser.CopyProperties(user);
                // Keep the stored permissions
                user.Permissions.Clear();
                user.Permissions = lastUser.Permissions;
                logger.LogExit(logEnter);
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Deletes the user.
        /// </summary>
        /// <param name="user">The RENVATEC user.</param>
        public void Delete(RENVATECUser user)
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                if (user == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null user.");
                    logger.LogExit(logEnter);
                    return;
                }

                // The cached entry is removed before DeleteModel runs, so it is gone from
                // _userRepository even if DeleteModel then throws. DeleteModel is called with
                // Terminated whether or not a cached entry was found.
                RENVATECUser lastUser = GetUserByUID(user.UID);
                if (lastUser != null && _userRepository != null && _userRepository.Contains(lastUser))
                {
                    _userRepository.Remove(lastUser);
                }

                DeleteModel(user, "Terminated");
                logger.LogExit(logEnter);
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Gets a User by unique user name.
        /// </summary>
        /// <param name="userName">Name of the user.</param>
        /// <returns></returns>
        public RENVATECUser GetUserByName(string userName)
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                // Looks first in _userRepository for an exact, case-sensitive Name match, and
                // skips this step when the repository is null. Otherwise it falls back to a store
                // lookup by name and passes any user found to AddUserToRepository. Null means
                // neither source had the user.
                RENVATECUser result = null;
                if (_userRepository != null)
                {
                    result = _userRepository.FirstOrDefault(p => p.Name == userName);
                }

                if (result != null)
                {
                    logger.LogExit(logEnter);
                    return result;
                }

                IObject obj = GetObjectByModelName(userName, new RENVATECUser());
                if (obj != null)
                {
                    result = new RENVATECUser(obj);
                    AddUserToRepository(result);
                }

                logger.LogExit(logEnter);
                return result;
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Get current login user.
        /// </summary>
        /// <returns></returns>
        public RENVATECUser GetCurrentUser()
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                RENVATECUser renvatecUser = null;
                // When there is no session, the result is null. Otherwise the session user's
                // IObject is mapped to a RENVATECUser through GetUserByObject.
                if (_spfSessionData != null)
                {
                    renvatecUser = GetUserByObject(_spfSessionData.User.IObject);
                }

                logger.LogExit(logEnter);
                return renvatecUser;
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Gets list of roles that implement IMMSRole interface.
        /// </summary>
        /// <returns></returns>
        public IList<RENVATECRole> GetRENVATECRoles()
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                var roles = new List<RENVATECRole>();
                IObjectDictionary roleObjects = GetRENVATECClientRoles();
                if (roleObjects == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null obj dictionary.");
                    logger.LogExit(logEnter);
                    return roles;
                }

                IObjectEnumerator objectEnumarator = roleObjects.GetEnumerator();
                if(objectEnumarator == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null object enumerator.");
                    logger.LogExit(logEnter);
                    return roles;
                }

                while (objectEnumarator.MoveNext())
                {
                    IObject obj = objectEnumarator.Value;
                    // Only SPFRole objects that also carry the IMMSRole interface are returned.
                    // Other roles and other classes in the dictionary are skipped.
                    if (obj != null && obj.ClassDefinitionUID == "SPFRole" && obj.Interfaces.Contains("IMMSRole"))
                    {
                        RENVATECRole role = new RENVATECRole(obj);
                        roles.Add(role);
                        // An empty description is filled with the role name before sorting, so
                        // such roles sort by name among the rest. A role named Admin with no
                        // description sorts as "Admin", ahead of a role described as "Operator".
                        if (String.IsNullOrEmpty(role.Description))
                        {
                            role.Description = role.Name;
                        }
                    }
                }

                logger.LogExit(logEnter);
                return roles.OrderBy(p => p.Description).ToList();
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Gets the roles of the given user.
        /// </summary>
        /// <returns></returns>
        public IList<RENVATECRole> GetUserRoles(string userUid)
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                // An empty UID returns null, while a UID with no role dictionary or no roles
                // returns an empty list, so callers can get either kind of empty result.
                if (string.IsNullOrEmpty(userUid))
                {
                    logger.LogInfo("[LOG INFO RETURN] Null or empty user UID.");
                    logger.LogExit(logEnter);
                    return null;
                }

                var roles = new List<RENVATECRole>();                
                IObjectDictionary roleObjects = GetRENVATECUserRoles(userUid);
                if (roleObjects == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null obj dictionary.");
                    logger.LogExit(logEnter);
                    return roles;
                }

                IObjectEnumerator objectEnumarator = roleObjects.GetEnumerator();
                if(objectEnumarator == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null object enumerator.");
                    logger.LogExit(logEnter);
                    return roles;
                }

                while (objectEnumarator.MoveNext())
                {
                    IObject obj = objectEnumarator.Value;
                    // Unlike GetRENVATECRoles, the IMMSRole interface is not required here, so every
                    // role of the user is returned.
                    if (obj != null && obj.ClassDefinitionUID == "SPFRole")
                    {
                        RENVATECRole role = new RENVATECRole(obj);
                        roles.Add(role);
                    }
                }

                logger.LogExit(logEnter);
                // Descriptions are not defaulted here, so roles whose Description is null or empty
                // sort ahead of those that have one.
                return roles.OrderBy(p => p.Description).ToList();
            }
            catch (Exception)
            {
               logger.LogExit(logEnter);
               throw;
            }
        }

        /// <summary>
        /// Gets the list of users in a given role.
        /// </summary>
        /// <param name="roleName">Name of the role.</param>
        /// <returns></returns>
        public IList<RENVATECUser> GetUsersByRole(string roleName)
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                // Null is returned for an empty role name or when no role object is found by that
                // name. An empty list means the role exists but no users came back.
                if (string.IsNullOrEmpty(roleName))
                {
                    logger.LogInfo("[LOG INFO RETURN] Null or empty role name.");
                    logger.LogExit(logEnter);
                    return null;
                }

                IObject roleObj = GetObjectByModelName(roleName, new RENVATECRole());
                if(roleObj == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to create role object by role name.");
                    logger.LogExit(logEnter);
                    return null;
                }

                var users = new List<RENVATECUser>();
                IObjectDictionary userObjects = RENVATECGetUsersForRoleInConfig(roleObj, "");
                if (userObjects == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null obj dictionary.");
                    logger.LogExit(logEnter);
                    return users;
                }

                IObjectEnumerator objectEnumarator = userObjects.GetEnumerator();
                if(objectEnumarator == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null object enumerator.");
                    logger.LogExit(logEnter);
                    return users;
                }

                while (objectEnumarator.MoveNext())
                {
                    IObject obj = objectEnumarator.Value;
                    if (obj != null && obj.ClassDefinitionUID == "SPFLoginUser")
                    {
                        // Each SPFLoginUser object goes through AddUserToRepository, and the user
                        // it returns is what the list holds. The finished list is sorted by
                        // SPFLoginName.
                        RENVATECUser renvatecUser = AddUserToRepository(obj);
                        users.Add(renvatecUser);
                    }
                }

                logger.LogExit(logEnter);
                return users.OrderBy(p => p.SPFLoginName).ToList();
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Sets the roles of the user.
        /// </summary>
        /// <param name="userUid">UID of the user.</param>
        /// <param name="rolesUid">The role UIDs.</param>
        public void SetUserRoles(string userUid, IList<string> rolesUid)
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                // An empty user UID returns without an info log, unlike the other guards. rolesUid
                // is copied with ToList before it is passed on, and a null rolesUid makes ToList
                // throw ArgumentNullException, which the catch rethrows.
                if (string.IsNullOrEmpty(userUid))
                {
                    logger.LogExit(logEnter);
                    return;
                }
                SetRolesForUser(userUid, rolesUid.ToList());
                logger.LogExit(logEnter);
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Gets the login user permissions.
        /// </summary>
        /// <returns></returns>
        public IList<PermissionType> GetLoginUserPermissions()
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                var permissions = new List<PermissionType>();
                // Maps each SPFMethod object from RENVATECGetClientMethods to a permission through
                // _spfObjects.GetClientPremission. The Contains check keeps one entry per distinct
                // permission in first-seen order, so methods mapping to X, Y, X give the list X,
                // Y.
                IObjectDictionary clientMethods = RENVATECGetClientMethods();
                if(clientMethods == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null obj dictionary.");
                    logger.LogExit(logEnter);
                    return permissions;
                }

                IObjectEnumerator objectEnumarator = clientMethods.GetEnumerator();
                if (objectEnumarator == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null object enumerator.");
                    logger.LogExit(logEnter);
                    return permissions;
                }

                while (objectEnumarator.MoveNext())
                {
                    IObject obj = objectEnumarator.Value;
                    if (obj != null && obj.ClassDefinitionUID == "SPFMethod")
                    {
                        PermissionType renvatecMethod = _spfObjects.GetClientPremission(obj);
                        if (!permissions.Contains(renvatecMethod))
                        {
                            permissions.Add(renvatecMethod);
                        }
                    }
                }

                logger.LogExit(logEnter);
                return permissions;
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }

        /// <summary>
        /// Gets the factory's users.
        /// </summary>
        /// <param name="factoryObject">The factory object.</param>
        /// <returns></returns>
        private IList<RENVATECUser> GetFactoryUsers(IObject factoryObject)
        {
            Type currMethod = MethodBase.GetCurrentMethod().ReflectedType;
            string logEnter = String.Format(Resources.RENVATECLoggerAPIBaseFormat, currMethod != null ? currMethod.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logEnter);

                IList<RENVATECUser> users = new List<RENVATECUser>();

                // Users come from the objects accessible for the given factory. Only SPFLoginUser
                // objects are kept, each passed through AddUserToRepository, in the order the
                // dictionary yields them, with no sorting, unlike GetUsersByRole. A null
                // dictionary gives an empty list.
                IObjectDictionary objCollection = GetAccessibleUsersForFactory(factoryObject);
                if (objCollection == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] No accessible users for factory found.");
                    logger.LogExit(logEnter);
                    return users;
                }

                // Get model users and add them 
                IObjectEnumerator objEnum = objCollection.GetEnumerator();
                while (objEnum.MoveNext())
                {
                    IObject obj = objEnum.Value;
                    if (obj != null && obj.ClassDefinitionUID == "SPFLoginUser")
                    {
                        RENVATECUser user = AddUserToRepository(obj);
                        users.Add(user);
                    }
                }

                logger.LogExit(logEnter);
                return users;
            }
            catch (Exception)
            {
                logger.LogExit(logEnter);
                throw;
            }
        }
    }
}
