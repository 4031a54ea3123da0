/*
 * Reads login-kind records for a machine from the SPF store and adds up how many seconds of a time
 * window they cover. It also saves, updates, deletes and looks up machines of the current factory,
 * reloads their programs and lists machine categories. Time totals come from
 * GetLoginKindRecordsTime, which combines four queries: records wholly inside the window, one that
 * starts before it, one that ends after it, and one that spans it. Machine operations share
 * _currentRENVATECFactory, whose RENVATECMachines list acts as the in-memory cache, and writes go
 * to SPF first and then update that cache. Category names and types are loaded once into
 * _machineCategoriesWithTypes and reused. Each public machine method and each private machine
 * helper logs entry and exit on every path, including exceptions, which are rethrown.
 */
namespace RENVATEC.Data
{

    using System;
    using System.Collections.Generic;
    using System.Linq;

    using SPF.Client.Administration;
    using SPF.Client.Schema.Collection;
    using SPF.Client.Schema.Interface;

    using RENVATECStrings.Properties;

    public partial class RENVATECDao
    {
        #region login record relation GetData Method

        /// <summary>
        /// Returns all records linked to the machine by name whose start and end both fall inside
        /// the window, using &gt;= and &lt;= on the server side, sorted by start time. A null query
        /// result gives an empty list rather than null. Records whose start or end reads as
        /// DateTime.MinValue are dropped, so every returned record has both times set, which the
        /// duration sums later rely on.
        /// </summary>
        private IList<RENVATECLoginKindRecord> GetLoginKindRecordsBetweenStartEndDate(RENVATECMachine machine, DateTime startDate, DateTime endDate)
        {
            var startDateStr = this.DateTimeToSPFString(startDate);
            var endDateStr = this.DateTimeToSPFString(endDate);
            IList<RENVATECLoginKindRecord> objs = new List<RENVATECLoginKindRecord>();
            // Dates are sent as SPF strings with the comparison operator prefixed, e.g. ">="
            // followed by the start string; the relation filter keeps only records linked to a
            // machine whose Name equals machine.Name.
            var qRequest = new QueryRequest(_spfSessionData, false);
            qRequest.AddQueryInterface("IMMSLoginKindRecord");
            qRequest.AddQueryProperty("RENVATECLoginKindRecordStartTime", ">=" + startDateStr);
            qRequest.AddQueryProperty("RENVATECLoginKindRecordEndTime", "<=" + endDateStr);
            qRequest.AddQueryRelDef("RENVATECLoginRecordMachine", "+", "Name", machine.Name);
            var queryResult = qRequest.ExecuteQuery();
            if (queryResult == null)
            {
                return objs;
            }
            // The sort runs before enumeration, so records are added to the list in start-time
            // order.
            queryResult.IObjectDictionary.Sort("IMMSLoginKindRecord", "RENVATECLoginKindRecordStartTime");
            var objDictionary = queryResult.IObjectDictionary.GetEnumerator();
            while (objDictionary.MoveNext())
            {
                var value = objDictionary.Value;
                // The result dictionary can hold objects of other interfaces; only login-kind
                // records are wrapped and kept.
                if (value.Interfaces.Contains("IMMSLoginKindRecord"))
                {
                    var loginRecord = new RENVATECLoginKindRecord(value);
                    if (loginRecord.RENVATECLoginKindRecordStartTime == DateTime.MinValue ||
                        loginRecord.RENVATECLoginKindRecordEndTime == DateTime.MinValue)
                    {
                        continue;
                    }
                    objs.Add(loginRecord);
                }
            }
            return objs;
        }

        /// <summary>
        /// Finds a record that starts before the window and ends inside it, that is start &lt;
        /// startDate &lt; end &lt; endDate. The server filters the end time with BETWEEN, and the
        /// loop checks again with strict comparisons, so an end exactly on startDate or endDate is
        /// not returned from here. Only the first match in dictionary order is returned; null when
        /// nothing matches or the query yields nothing.
        /// </summary>
        private RENVATECLoginKindRecord GetLoginKindRecordStartBeforeStartDate(RENVATECMachine machine, DateTime startDate, DateTime endDate)
        {
            var startDateStr = this.DateTimeToSPFString(startDate);
            var endDateStr = this.DateTimeToSPFString(endDate);
            var qRequest = new QueryRequest(_spfSessionData, false);
            qRequest.AddQueryInterface("IMMSLoginKindRecord");
            qRequest.AddQueryProperty("RENVATECLoginKindRecordStartTime", "<" + startDateStr);
            qRequest.AddQueryProperty("RENVATECLoginKindRecordEndTime", "BETWEEN(" + startDateStr + " AND " + endDateStr + ")");
            qRequest.AddQueryRelDef("RENVATECLoginRecordMachine", "+", "Name", machine.Name);
            var queryResult = qRequest.ExecuteQuery();
            if (queryResult == null)
            {
                return null;
            }
            var objDictionary = queryResult.IObjectDictionary.GetEnumerator();
            while (objDictionary.MoveNext())
            {
                var value = objDictionary.Value;
                if (value.Interfaces.Contains("IMMSLoginKindRecord"))
                {
                    var loginRecord = new RENVATECLoginKindRecord(value);
                    if (loginRecord.RENVATECLoginKindRecordStartTime == DateTime.MinValue ||
                        loginRecord.RENVATECLoginKindRecordEndTime == DateTime.MinValue)
                    {
                        continue;
                    }
                    if (loginRecord.RENVATECLoginKindRecordStartTime < startDate && loginRecord.RENVATECLoginKindRecordEndTime > startDate &&
                        loginRecord.RENVATECLoginKindRecordEndTime < endDate)
                    {
                        return loginRecord;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Mirror of the start-side lookup: finds a record with startDate &lt; start &lt; endDate
        /// &lt; end, i.e. one that begins inside the window and runs past its end. The loop checks
        /// the BETWEEN filter again with strict comparisons and returns the first match in
        /// dictionary order, or null.
        /// </summary>
        private RENVATECLoginKindRecord GetLoginKindRecordEndAfterEndDate(RENVATECMachine machine, DateTime startDate, DateTime endDate)
        {
            var startDateStr = this.DateTimeToSPFString(startDate);
            var endDateStr = this.DateTimeToSPFString(endDate);
            var qRequest = new QueryRequest(_spfSessionData, false);
            qRequest.AddQueryInterface("IMMSLoginKindRecord");
            qRequest.AddQueryProperty("RENVATECLoginKindRecordStartTime", "BETWEEN(" + startDateStr + " AND " + endDateStr + ")");
            qRequest.AddQueryProperty("RENVATECLoginKindRecordEndTime", ">" + endDateStr);
            qRequest.AddQueryRelDef("RENVATECLoginRecordMachine", "+", "Name", machine.Name);
            var queryResult = qRequest.ExecuteQuery();
            if (queryResult == null)
            {
                return null;
            }
            var objDictionary = queryResult.IObjectDictionary.GetEnumerator();
            while (objDictionary.MoveNext())
            {
                var value = objDictionary.Value;
                if (value.Interfaces.Contains("IMMSLoginKindRecord"))
                {
                    var loginRecord = new RENVATECLoginKindRecord(value);
                    if (loginRecord.RENVATECLoginKindRecordStartTime == DateTime.MinValue ||
                        loginRecord.RENVATECLoginKindRecordEndTime == DateTime.MinValue)
                    {
                        continue;
                    }
                    if (loginRecord.RENVATECLoginKindRecordStartTime > startDate && loginRecord.RENVATECLoginKindRecordStartTime < endDate &&
                        loginRecord.RENVATECLoginKindRecordEndTime > endDate)
                    {
                        return loginRecord;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Finds a record that starts strictly before startDate and ends strictly after endDate, so
        /// the whole window lies inside it. Only the first such record is returned, null if none.
        /// </summary>
        private RENVATECLoginKindRecord GetLoginKindRecordIncludeStartEndDate(RENVATECMachine machine, DateTime startDate, DateTime endDate)
        {
            var startDateStr = this.DateTimeToSPFString(startDate);
            var endDateStr = this.DateTimeToSPFString(endDate);
            var qRequest = new QueryRequest(_spfSessionData, false);
            qRequest.AddQueryInterface("IMMSLoginKindRecord");
            qRequest.AddQueryProperty("RENVATECLoginKindRecordStartTime", "<" + startDateStr);
            qRequest.AddQueryProperty("RENVATECLoginKindRecordEndTime", ">" + endDateStr);
            qRequest.AddQueryRelDef("RENVATECLoginRecordMachine", "+", "Name", machine.Name);
            var queryResult = qRequest.ExecuteQuery();
            if (queryResult == null)
            {
                return null;
            }
            var objDictionary = queryResult.IObjectDictionary.GetEnumerator();
            while (objDictionary.MoveNext())
            {
                var value = objDictionary.Value;
                if (value.Interfaces.Contains("IMMSLoginKindRecord"))
                {
                    var loginRecord = new RENVATECLoginKindRecord(value);
                    if (loginRecord.RENVATECLoginKindRecordStartTime == DateTime.MinValue ||
                        loginRecord.RENVATECLoginKindRecordEndTime == DateTime.MinValue)
                    {
                        continue;
                    }
                    if (loginRecord.RENVATECLoginKindRecordStartTime < startDate &&
                        loginRecord.RENVATECLoginKindRecordEndTime > endDate)
                    {
                        return loginRecord;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Looks for a login record on the machine that has no end time. The query keeps records
        /// whose end time is at or past the SPF string of DateTime.MaxValue, then sorts by
        /// CreationDate so the last object collected is the newest created. Only that last object
        /// is examined: it is returned when its end time reads as DateTime.MinValue, its start time
        /// is set and it started before endDate; otherwise the result is null, and earlier objects
        /// are never considered.
        /// </summary>
        private RENVATECLoginKindRecord GetLoginKindRecordIsLogin(RENVATECMachine machine, DateTime startDate, DateTime endDate)
        {
            this.DateTimeToSPFString(startDate);
            var endDateStr = this.DateTimeToSPFString(DateTime.MaxValue);
            var qRequest = new QueryRequest(_spfSessionData, false);
            qRequest.AddQueryInterface("IMMSLoginKindRecord");
            qRequest.AddQueryProperty("RENVATECLoginKindRecordEndTime", ">=" + endDateStr);
            qRequest.AddQueryRelDef("RENVATECLoginRecordMachine", "+", "Name", machine.Name);
            var queryResult = qRequest.ExecuteQuery();
            if (queryResult == null)
            {
                return null;
            }
            queryResult.IObjectDictionary.Sort("IObject", "CreationDate");
            var objDictionary = queryResult.IObjectDictionary.GetEnumerator();
            IList<IObject> objs = new List<IObject>();
            while (objDictionary.MoveNext())
            {
                var value = objDictionary.Value;
                if (value.Interfaces.Contains("IMMSLoginKindRecord"))
                {
                    objs.Add(value);
                }
            }
            // Count > 0 already ensures LastOrDefault has an element; the null check covers a null
            // entry in the list.
            if (objs.Count > 0)
            {
                var lastOne = objs.LastOrDefault();
                if (lastOne == null)
                {
                    return null;
                }
                var loginRecord = new RENVATECLoginKindRecord(lastOne);
                if (loginRecord.RENVATECLoginKindRecordEndTime == DateTime.MinValue &&
                     loginRecord.RENVATECLoginKindRecordStartTime != DateTime.MinValue && loginRecord.RENVATECLoginKindRecordStartTime < endDate)
                {
                    return loginRecord;
                }
            }
            return null;
        }

        /// <summary>
        /// Sums record durations in seconds, skipping any record with an unset start or end.
        /// Example: records 10:00–10:30 and 11:00–11:15 give 1800 + 900 = 2700. An empty list gives
        /// 0.
        /// </summary>
        private double GetLoginKindRecordsTime(IList<RENVATECLoginKindRecord> loginRecords)
        {
            double totalTime = 0;
            foreach (var record in loginRecords)
            {
                if (record.RENVATECLoginKindRecordEndTime == DateTime.MinValue ||
                    record.RENVATECLoginKindRecordStartTime == DateTime.MinValue)
                {
                    continue;
                }
                var timeSpan = record.RENVATECLoginKindRecordEndTime.Subtract(record.RENVATECLoginKindRecordStartTime);
                totalTime += timeSpan.TotalSeconds;
            }
            return totalTime;
        }

        /// <summary>
        /// Total seconds of login records for the machine inside the window, clipping records that
        /// cross its edges. Example for window 08:00–12:00: an inner record 09:30–10:00 adds 1800;
        /// a record 07:00–09:00 adds only 09:00 − 08:00 = 3600; a record 11:00–13:00 adds 12:00 −
        /// 11:00 = 3600; total 9000. A record running 07:00–13:00 would instead add the full
        /// window, 14400. Each edge case contributes at most one record, the first one found. Four
        /// separate queries run against SPF per call.
        /// </summary>
        private double GetLoginKindRecordsTime(RENVATECMachine machine, DateTime startDate, DateTime endDate)
        {
            var records = this.GetLoginKindRecordsBetweenStartEndDate(machine, startDate, endDate);
            double totalTime = 0;
            // Same summing as the list overload; records from the inner query already have both
            // times set, so the MinValue check here skips nothing extra.
            foreach (var record in records)
            {
                if (record.RENVATECLoginKindRecordEndTime == DateTime.MinValue ||
                    record.RENVATECLoginKindRecordStartTime == DateTime.MinValue)
                {
                    continue;
                }
                var timeSpan = record.RENVATECLoginKindRecordEndTime.Subtract(record.RENVATECLoginKindRecordStartTime);
                totalTime += timeSpan.TotalSeconds;
            }
            // Only the part of the record after startDate is added, i.e. its end minus startDate;
            // the positive-seconds guard keeps a zero or negative span from lowering the total.
            var recordBeginBeforeEndBefore = this.GetLoginKindRecordStartBeforeStartDate(machine, startDate, endDate);
            if (recordBeginBeforeEndBefore != null)
            {
                if (recordBeginBeforeEndBefore.RENVATECLoginKindRecordEndTime != DateTime.MinValue)
                {
                    var timeSpan = recordBeginBeforeEndBefore.RENVATECLoginKindRecordEndTime.Subtract(startDate);
                    if (timeSpan.TotalSeconds > 0)
                    {
                        totalTime += timeSpan.TotalSeconds;
                    }
                }
            }
            // Only the part of the record before endDate counts, i.e. endDate minus the record's
            // start; zero or negative spans are ignored.
            var recordBeginAfterEndBefore = this.GetLoginKindRecordEndAfterEndDate(machine, startDate, endDate);
            if (recordBeginAfterEndBefore != null)
            {
                if (recordBeginAfterEndBefore.RENVATECLoginKindRecordStartTime != DateTime.MinValue)
                {
                    var timeSpan = endDate.Subtract(recordBeginAfterEndBefore.RENVATECLoginKindRecordStartTime);
                    if (timeSpan.TotalSeconds > 0)
                    {
                        totalTime += timeSpan.TotalSeconds;
                    }
                }
            }
            // A record spanning the whole window adds the window length once, whatever the
            // record's real length. When endDate is not after startDate the span is zero or
            // negative and nothing is added.
            var records2 = this.GetLoginKindRecordIncludeStartEndDate(machine, startDate, endDate);
            if (records2 != null)
            {
                var timeSpan = endDate.Subtract(startDate);
                if (timeSpan.TotalSeconds > 0)
                {
                    totalTime += timeSpan.TotalSeconds;
                }
            }
            return totalTime;
        }

        #endregion

        /// <summary>
        /// Machine list of the current factory, or null when no factory is selected;
        /// GetMachineByUID and GetMachineByName search it.
        /// </summary>
        public IList<RENVATECMachine> MachineRepository
        {
            get
            {
                if (this._currentRENVATECFactory != null)
                {
                    return this._currentRENVATECFactory.RENVATECMachines;
                }
                return null;
            }
        }

        /// <summary>
        /// Category names, loaded from SPF on first read and kept in _machineCategoriesWithTypes
        /// afterwards. The keys always include the empty string seeded by
        /// GetMachineCategoriesWithTypes, which sorts first, so index 0 is "".
        /// </summary>
        public List<string> MachineCategories
        {
            get
            {
                if (this._machineCategoriesWithTypes == null)
                {
                    this._machineCategoriesWithTypes = this.GetMachineCategoriesWithTypes();
                }
                return this._machineCategoriesWithTypes.Keys.OrderBy(p => p).ToList();
            }
        }

        /// <summary>
        /// Creates a new machine object in SPF, links it to its factory or sub-factory, commits,
        /// and then adds the machine to the factory's in-memory list. Returns without writing when
        /// validation fails or no container object can be created.
        /// </summary>
        public void Save(RENVATECMachine machine)
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                // ValidateMachine returns false when no current factory is set, which also
                // guarantees _currentRENVATECFactory is non-null when its UID is read below; a
                // duplicate name makes it throw, and that exception leaves Save.
                if (!ValidateMachine(machine))
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Unable to validate machine.");
                    this.logger.LogExit(methodName);
                    return;
                }

                // New objects and relationships are staged in this container and only written when
                // CommitChanges runs.
                var dictionary = new ContainerObjectDictionary(ref _spfSessionData);
                var parent = this.CreateNewObject(dictionary, machine);
                if (parent == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Unable to create SPF container.");
                    this.logger.LogExit(methodName);
                    return;
                }

                // The upload happens before CopyTo so the SPF object receives the value
                // UploadPictureFile returns; null as the last argument means no previous picture
                // exists.
                if (!string.IsNullOrEmpty(machine.RENVATECMachinePictureFile))
                {
                    machine.RENVATECMachinePictureFile = UploadPictureFile(machine.FilePath, machine.RENVATECMachinePictureFile, null);
                }

                machine.CopyTo(parent);

                // A machine carrying a factory UID but no factory object is attached to the
                // current factory, so the relationship and list update below use it.
                if (!string.IsNullOrEmpty(machine.RENVATECFactoryUID) && machine.RENVATECFactory == null)
                {
                    machine.RENVATECFactory = this._currentRENVATECFactory;
                }

                // With no sub-factory UID, or with one equal to the current factory's UID, the
                // machine is linked directly to its factory through RENVATECFactoryMachines;
                // otherwise it is linked to the sub-factory found by that UID through
                // RENVATECSubFactoryMachines.
                if (string.IsNullOrEmpty(machine.RENVATECSubFactoryUID) ||
                    this._currentRENVATECFactory.UID == machine.RENVATECSubFactoryUID)
                {
                    this.CreateRelationship(dictionary, "RENVATECFactoryMachines",
                        this.GetObjectByRENVATECModel(machine.RENVATECFactory), parent);
                }
                else
                {
                    this.CreateRelationship(dictionary, "RENVATECSubFactoryMachines",
                        this.GetObjectByModelUID(new RENVATECSubFactory(machine.RENVATECSubFactoryUID), false), parent);
                }

                // UpdateAfterSave runs only when the commit returns an object, passing the
                // committed object to the model.
                var obj = this.CommitChanges(dictionary, this.GetClassName(machine));
                if (obj != null)
                {
                    machine.UpdateAfterSave(obj);
                }

                // This runs even when CommitChanges returned null, so the cache gains the machine
                // whether or not the model was updated from a committed object.
                if (machine.RENVATECFactory != null)
                {
                    machine.RENVATECFactory.RENVATECMachines.Add(machine);
                }

                this.logger.LogExit(methodName);
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Writes changed properties of a machine that already exists in the current factory's
        /// cache, found by UID. It returns without writing when validation fails, the cached
        /// machine is missing or its SPF object cannot be loaded.
        /// </summary>
        public void Update(RENVATECMachine machine)
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                if (!ValidateMachine(machine))
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Unable to validate machine.");
                    this.logger.LogExit(methodName);
                    return;
                }

                var oriMachine = this.GetMachineByUID(machine.UID);
                if (oriMachine == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Unable to find machine.");
                    this.logger.LogExit(methodName);
                    return;
                }

                var dictionary = new ContainerObjectDictionary(ref _spfSessionData);

                var obj = this.GetObjectByModelUID(machine, false);
                if (obj == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Unable to retrieve obj model.");
                    this.logger.LogExit(methodName);
                    return;
                }

                // The picture is uploaded only when the changed flag is set and FilePath is not
                // the empty string; the cached machine's file is passed as the previous picture.
                if (machine.RENVATECFilePictureChanged && machine.FilePath != "")
                {
                    machine.RENVATECMachinePictureFile = UploadPictureFile(machine.FilePath, machine.RENVATECMachinePictureFile, oriMachine.RENVATECMachinePictureFile);
                }

                // Properties are staged into the container and then written together by Commit.
                UpdateProperties(dictionary, machine, obj);
                dictionary.Commit();

                // The cached original takes the new values, so later lookups through
                // MachineRepository see the update; the passed instance itself is not put into the
                // cache.
                oriMachine.CopyProperties(machine);

                this.logger.LogExit(methodName);
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Marks the machine's model with "Terminated" through DeleteModel, then removes it from
        /// the in-memory factory. A null machine is logged and ignored.
        /// </summary>
        public void Delete(RENVATECMachine machine)
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                if (machine == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null machine.");
                    this.logger.LogExit(methodName);
                    return;
                }

                DeleteModel(machine, "Terminated");

                // The machine's own factory is used when set; otherwise the current factory is
                // used, but only when the machine carries a factory UID.
                if (machine.RENVATECFactory != null)
                {
                    machine.RENVATECFactory.Delete(machine);
                }
                else if (!string.IsNullOrEmpty(machine.RENVATECFactoryUID) &&
                    this._currentRENVATECFactory != null)
                {
                    this._currentRENVATECFactory.Delete(machine);
                }

                this.logger.LogExit(methodName);
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Replaces a machine's program relations and batch programs with freshly loaded ones. It
        /// needs a current factory, because the reload is done by machine name within that factory.
        /// </summary>
        public void RefreshPrograms(RENVATECMachine machine)
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                if (machine == null || this._currentRENVATECFactory == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null machine or current factory.");
                    this.logger.LogExit(methodName);
                    return;
                }

                var newMachine = this.GetMachineDataByName(machine.Name, this._currentRENVATECFactory.Name, true);
                if (newMachine == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null new machine.");
                    this.logger.LogExit(methodName);
                    return;
                }

                // The old lists are cleared before being replaced, so any other reference to those
                // same list objects sees them empty afterwards.
                machine.RENVATECMachineProgramRels.Clear();
                machine.RENVATECBatchPrograms.Clear();
                machine.RENVATECMachineProgramRels = newMachine.RENVATECMachineProgramRels;
                machine.RENVATECBatchPrograms = newMachine.RENVATECBatchPrograms;

                this.logger.LogExit(methodName);
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Loads one machine by name within the named factory and returns null when either name is
        /// empty or no machine is found.
        /// </summary>
        public RENVATECMachine GetMachineByName(string machineName, string factoryName)
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                if (string.IsNullOrEmpty(machineName) || string.IsNullOrEmpty(factoryName))
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null machine name or factory name.");
                    this.logger.LogExit(methodName);
                    return null;
                }

                // The current factory is reloaded when it is empty or holds a factory other than
                // factoryName. The returned machine is then bound to the current factory.
                this.SwitchToDefaultFactory(factoryName, true);
                if (this._currentRENVATECFactory == null || this._currentRENVATECFactory.Name != factoryName)
                {
                    this._currentRENVATECFactory = this.GetFactoryByName(factoryName);
                }

                // The current factory may have changed above, so the lookup uses the factoryName
                // argument rather than the cached factory's name.
                var machine = this.GetMachineDataByName(machineName, factoryName, false);
                if (machine == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null machine.");
                    this.logger.LogExit(methodName);
                    return null;
                }

                this.SetMachineLinkedIn(machine);
                machine.RENVATECFactory = this._currentRENVATECFactory;

                this.logger.LogExit(methodName);
                return machine;
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Finds the machine in the current factory's cache by UID, so a current factory must be
        /// set or the lookup dereferences null. When found, it is reloaded by name and only its
        /// program relations are swapped for the fresh ones; batch programs stay as they are. The
        /// cached instance is returned, or null for an empty UID or no match.
        /// </summary>
        public RENVATECMachine GetMachineData(string machineUID)
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                if (string.IsNullOrEmpty(machineUID))
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null machine UID.");
                    this.logger.LogExit(methodName);
                    return null;
                }

                var result = this._currentRENVATECFactory.RENVATECMachines.FirstOrDefault(p => p.UID == machineUID);
                if (result != null)
                {
                    var machineWithPrograms = GetMachineDataByName(result.Name, this._currentRENVATECFactory.Name, true);
                    if (machineWithPrograms != null)
                    {
                        result.RENVATECMachineProgramRels.Clear();
                        result.RENVATECMachineProgramRels = machineWithPrograms.RENVATECMachineProgramRels;
                    }
                }

                this.logger.LogExit(methodName);
                return result;
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Returns the types listed for a category, loading the category cache on first use. ToList
        /// gives the caller a new list, so changing it does not alter the cache. An unknown
        /// category gives an empty list, and the seeded empty-string category also gives an empty
        /// list.
        /// </summary>
        public List<string> GetMachineCategoryTypes(string categoryName)
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                if (this._machineCategoriesWithTypes == null)
                {
                    this._machineCategoriesWithTypes = this.GetMachineCategoriesWithTypes();
                }
                if (this._machineCategoriesWithTypes != null && this._machineCategoriesWithTypes.Keys.Contains(categoryName))
                {
                    this.logger.LogExit(methodName);
                    return this._machineCategoriesWithTypes[categoryName].ToList();
                }

                this.logger.LogExit(methodName);
                return new List<string>();
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Wraps an SPF object as a machine bound to the given factory; factory must be non-null
        /// because its UID is read. CopyFactoryWorkingDays is called after RENVATECFactory is
        /// assigned in the initializer.
        /// </summary>
        private RENVATECMachine CreateRENVATECMachine(IObject obj, RENVATECFactory factory)
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                var machine = new RENVATECMachine(obj) { RENVATECFactory = factory, RENVATECFactoryUID = factory.UID };
                machine.CopyFactoryWorkingDays();

                this.logger.LogExit(methodName);
                return machine;
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// First cached machine whose UID equals machineUID exactly; null when no factory is
        /// selected or no UID matches.
        /// </summary>
        private RENVATECMachine GetMachineByUID(string machineUID)
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                var machines = this.MachineRepository;
                if (machines != null)
                {
                    this.logger.LogExit(methodName);
                    return machines.FirstOrDefault(p => p.UID == machineUID);
                }

                this.logger.LogExit(methodName);
                return null;
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// First cached machine with exactly this name; the match is case-sensitive, unlike the
        /// case-insensitive duplicate check in ValidateMachine.
        /// </summary>
        private RENVATECMachine GetMachineByName(string machineName)
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                var machines = this.MachineRepository;
                if (machines != null)
                {
                    this.logger.LogExit(methodName);
                    return machines.Where(p => p.Name == machineName).FirstOrDefault();
                }

                this.logger.LogExit(methodName);
                return null;
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Returns null rather than an empty list when either input is null or the relation cannot
        /// be expanded. Related objects whose class is not RENVATECProgram are skipped.
        /// </summary>
        private IList<RENVATECMachineProgramRel> GetMachineProgramRels(IObject objMachine, RENVATECMachine renvatecMachine, ExpandRelationSource ptSource = default(ExpandRelationSource))
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                if (objMachine == null || renvatecMachine == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null obj machine or RENVATEC machine.");
                    this.logger.LogExit(methodName);
                    return null;
                }

                // Related objects are expanded through the "RENVATECMachinePrograms" relation;
                // ptSource is passed here and again to GetProgramByObject.
                var objPrograms = GetEnd2Objects(objMachine, "RENVATECMachinePrograms", ptSource);
                if (objPrograms == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null obj programs.");
                    this.logger.LogExit(methodName);
                    return null;
                }

                IList<RENVATECMachineProgramRel> renvatecPrograms = new List<RENVATECMachineProgramRel>();
                var itor = objPrograms.GetEnumerator();
                while (itor.MoveNext())
                {
                    var item = itor.Value;
                    if (item == null)
                    {
                        continue;
                    }
                    if (item.ClassDefinitionUID != "RENVATECProgram")
                    {
                        continue;
                    }
                    var program = GetProgramByObject(item, ptSource);
                    // Each relation pairs this machine model with its program, so every item in
                    // the list refers back to renvatecMachine.
                    var obj = new RENVATECMachineProgramRel(renvatecMachine, program);
                    renvatecPrograms.Add(obj);
                }

                this.logger.LogExit(methodName);
                return renvatecPrograms;
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Builds the batch programs related to a machine object, skipping null items and objects
        /// whose class is not RENVATECBatchProgram. Like GetMachineProgramRels it returns null, not
        /// an empty list, for null inputs or when the relation cannot be expanded.
        /// </summary>
        private IList<RENVATECBatchProgram> GetMachineBatchPrograms(IObject objMachine, RENVATECMachine renvatecMachine, ExpandRelationSource ptSource = default(ExpandRelationSource))
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                if (objMachine == null || renvatecMachine == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null obj machine or RENVATEC machine.");
                    this.logger.LogExit(methodName);
                    return null;
                }

                var objBatchPrograms = GetEnd2Objects(objMachine, "RENVATECMachineBatchProgram", ptSource);
                if (objBatchPrograms == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null obj batch programs.");
                    this.logger.LogExit(methodName);
                    return null;
                }

                IList<RENVATECBatchProgram> renvatecBatchPrograms = new List<RENVATECBatchProgram>();
                var itor = objBatchPrograms.GetEnumerator();
                while (itor.MoveNext())
                {
                    var item = itor.Value;
                    if (item == null)
                    {
                        continue;
                    }
                    if (item.ClassDefinitionUID != "RENVATECBatchProgram")
                    {
                        continue;
                    }
                    var batchProgram = CreateRENVATECBatchProgram(item);
                    // The back-reference is set so each batch program points at the machine model
                    // passed in.
                    batchProgram.RENVATECMachine = renvatecMachine;
                    renvatecBatchPrograms.Add(batchProgram);
                }

                this.logger.LogExit(methodName);
                return renvatecBatchPrograms;
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Returns false when no current factory is selected, and throws when another cached
        /// machine has the same name. It returns true otherwise.
        /// </summary>
        private bool ValidateMachine(RENVATECMachine machine)
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);

                if (this._currentRENVATECFactory == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null current RENVATEC factory.");
                    this.logger.LogExit(methodName);
                    return false;
                }

                // Names are compared after ToUpper, so "Press1" and "PRESS1" clash; a machine with
                // the same UID is excluded, so updating a machine without renaming it passes.
                if (this._currentRENVATECFactory.RENVATECMachines.FirstOrDefault(p => p.Name.ToUpper() == machine.Name.ToUpper() && p.UID != machine.UID) != null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Machine name already exists.");
                    // The language is set from _cultureName just before the message resource is
                    // read for the exception.
                    RENVATECApplication.Current.SetCurrentLanguage(this._cultureName);
                    throw new SmartQualityException(Resources.Dao_MachineNameExist);
                }

                this.logger.LogExit(methodName);
                return true;
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Builds a map from category name to its type names from the categories held in
        /// _spfObjects. The map always contains the empty-string key with an empty list, even when
        /// SPF returns no categories.
        /// </summary>
        private Dictionary<string, List<string>> GetMachineCategoriesWithTypes()
        {
            var methodName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                System.Reflection.MethodBase.GetCurrentMethod().ReflectedType != null
                    ? System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, System.Reflection.MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(methodName);
                Dictionary<string, List<string>> categories = new Dictionary<string, List<string>> { { string.Empty, new List<string>() } };
                var dictionary = this._spfObjects.MachineCategories;
                if (dictionary == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null obj dictionary.");
                    this.logger.LogExit(methodName);
                    return categories;
                }

                var itor = dictionary.GetEnumerator();
                while (itor.MoveNext())
                {
                    var obj = itor.Value;
                    if (obj == null)
                    {
                        continue;
                    }
                    // When two categories share a name, the first one enumerated wins; the later
                    // one's types are neither loaded nor merged.
                    if (categories.Keys.Contains(obj.Name))
                    {
                        continue;
                    }
                    // Types are fetched by the category's UID, one call for each distinct category
                    // name.
                    var types = this.GetMachineCategoryTypesByUID(obj.UID);
                    categories.Add(obj.Name, types);
                }

                this.logger.LogExit(methodName);
                return categories;
            }
            catch (Exception)
            {
                this.logger.LogExit(methodName);
                throw;
            }
        }
    }
}
