/*
 * Finds programs that share a version object, creates and links program version objects, attaches
 * execute records and report objects, and builds machine report data: per-routine time shares,
 * status percentages, timelines, utilization rates, status hours and OEE for machines and the
 * whole factory. Each save or update method builds its own ContainerObjectDictionary over the
 * shared _spfSessionData and commits it before returning. Most report builders follow one order:
 * convert the string dates with ConvertToLocal, return an empty result when the span is zero, call
 * SetUtilizationsAndInprogressRecords to load machine data, then read it back per machine through
 * CreateMachineStatusTimes. The factory-level and per-machine OEE builders also write their
 * results onto _currentRENVATECFactory and its machines.
 */
using SPF.Client.Schema.Collection;
using SPF.Client.Administration;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using SPF.Client.Query;
using SPF.Client.Schema;
using SPF.Client;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using RENVATEC.Data;
using RENVATEC.Resource;
using RENVATECStrings;
using SSO.Client;
using NLog;
using SPF.Client.ClientBase.PLM.Query;
using SPF.Client.PLM.Model.Query;
using Microsoft.Win32;
using RENVATEC.BusinessLogic.Log;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        /// <summary>
        /// 将同名的版本的程序也查询出来
        /// </summary>
        /// <param name="program"></param>
        /// <returns></returns>
        private IList<RENVATECProgram> GetSameVersionPrograms(RENVATECProgram program)
        {
            // The header combines the declaring type's full name (an empty string when
            // ReflectedType is null) with the method name through the resource format string. The
            // same header goes to both LogEnter and LogExit so the log can pair them.
            var logHeader = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
              MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(logHeader);
                // A null program gives null, while a version with no related objects later gives
                // an empty list, so callers must handle both null and empty results.
                if (program == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null program.");
                    this.logger.LogExit(logHeader);
                    return null;
                }

                IObject renvatecObject = GetObjectByModelUID(program, false);
                // The version object is the end-1 side of RENVATECProgramVersionsProgram. Its end-2
                // side lists every program sharing that version.
                IObject endObject = GetEnd1Object(renvatecObject, "RENVATECProgramVersionsProgram", "RENVATECProgramVersions");
                // A program that was never linked to a version object has no end-1 object here.
                // SaveProgramVersion and UpdateProgramVersion are the methods that create that
                // link.
                if (endObject == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null obj program version.");
                    this.logger.LogExit(logHeader);
                    return null;
                }

                IList<RENVATECProgram> programsResult = new List<RENVATECProgram>();
                // Each kept entry is wrapped in a new RENVATECProgram, so the list holds new
                // instances, including one for the program passed in when it is related to the
                // same version.
                IObjectDictionary objDic = GetEnd2Objects(endObject, "RENVATECProgramVersionsProgram");
                if (objDic == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null obj programs.");
                    this.logger.LogExit(logHeader);
                    // Returns an empty list, not null, so callers can enumerate it without a null
                    // check.
                    return programsResult;
                }

                IObjectEnumerator enumerator = objDic.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    IObject tempObject = enumerator.Value;
                    // The related objects may be of other classes. Only RENVATECProgram entries are
                    // wrapped.
                    if (tempObject != null && tempObject.ClassDefinitionUID == "RENVATECProgram")
                    {
                        RENVATECProgram tempProgram = new RENVATECProgram(tempObject);
                        programsResult.Add(tempProgram);
                    }
                }
                this.logger.LogExit(logHeader);
                return programsResult;
            }
            catch (Exception e)
            {
                this.logger.LogExit(logHeader);
                throw;
            }
        }

        /// <summary>
        /// Looks up RENVATECProgram objects matching the keywords and wraps each one as a model.
        /// The result is never null: a null dictionary from the query gives an empty list.
        /// </summary>
        private IList<RENVATECProgram> GetProgramsByKeywords(List<string> keywords)
        {
            var logHeader = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(logHeader);
                List<RENVATECProgram> listProgram = new List<RENVATECProgram>();
                IObjectDictionary objectDictionary = RENVATECGetObjectsByKeywords("RENVATECProgram", keywords);
                if (objectDictionary == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null obj dictionary.");
                    this.logger.LogExit(logHeader);
                    return listProgram;
                }

                IObjectEnumerator enumerator = objectDictionary.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    IObject tempObject = enumerator.Value;
                    // The class test is an exact, case-sensitive string comparison, so an object
                    // whose class definition UID differs even in case is skipped.
                    if (tempObject != null && tempObject.ClassDefinitionUID == "RENVATECProgram")
                    {
                        RENVATECProgram tempProgram = new RENVATECProgram(tempObject);
                        listProgram.Add(tempProgram);
                    }
                }
                this.logger.LogExit(logHeader);
                return listProgram;
            }
            catch (Exception e)
            {
                this.logger.LogExit(logHeader);
                throw;
            }

        }

        /// <summary>
        /// Returns the UID of the design document revision linked to a routine object through
        /// RENVATECProductRevisionPartProgram, or an empty string when there is none.
        /// </summary>
        private string GetPartGUIDByRoutine(IObject pobjRoutine)
        {
            var logHeader = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(logHeader);
                string strPartGUID = string.Empty;
                // An object without the IMMSProgram interface is treated the same as a null
                // routine and gives an empty string.
                if (pobjRoutine == null || !pobjRoutine.Interfaces.Contains("IMMSProgram"))
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null or could not find part GUID by routine.");
                    this.logger.LogExit(logHeader);
                    return strPartGUID;
                }

                ISPFDocumentRevision docRevision = null;
                // Takes the relationships where the routine sits on the end-2 side, keeps those of
                // the RENVATECProductRevisionPartProgram definition, and enumerates their end-1
                // objects.
                IObjectEnumerator enumerator = pobjRoutine.GetEnd2Relationships().GetRels("RENVATECProductRevisionPartProgram").GetEnd1s().GetEnumerator();

                // The loop stops at the first revision or resolvable version, so with several
                // related documents the result depends on enumeration order.
                while (enumerator.MoveNext())
                {
                    IObject obj = enumerator.Value;
                    if (obj.ClassDefinitionUID == "SPFDesignDocRevision")
                    {
                        // The loop breaks here even if the cast yields null, and the result then
                        // stays empty.
                        docRevision = obj.Interfaces["ISPFDocumentRevision"] as ISPFDocumentRevision;
                        break;
                    }
                    else if (obj.ClassDefinitionUID == "SPFDesignDocVersion")
                    {
                        // A version is resolved to its owning revision through
                        // GetDocumentRevision. If the interface cast fails, the loop moves on to
                        // the next object instead of stopping.
                        ISPFDocumentVersion docVersion = obj.Interfaces["ISPFDocumentVersion"] as ISPFDocumentVersion;
                        if (docVersion != null)
                        {
                            docRevision = docVersion.GetDocumentRevision();
                            break;
                        }
                    }
                }

                if (docRevision != null)
                {
                    // The cast to InterfaceBase reaches the underlying IObject, so the returned
                    // value is the revision object's UID.
                    strPartGUID = ((InterfaceBase)docRevision).IObject.UID;
                }
                this.logger.LogExit(logHeader);
                return strPartGUID;
            }
            catch (Exception e)
            {
                this.logger.LogExit(logHeader);
                throw;
            }
        }


        /// <summary>
        /// Appends the execute records of the program on the machine, optionally limited by start
        /// and end dates, to program.RENVATECExecuteRecords. Records are not de-duplicated, so a
        /// second call over an overlapping range adds the same records again.
        /// </summary>
        public void SetProgramReportFile(RENVATECProgram program, RENVATECMachine machine, DateTime? startDate, DateTime? endDate)
        {
            var logHeader = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(logHeader);
                if (program == null || machine == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null program or machine.");
                    this.logger.LogExit(logHeader);
                    return;
                }

                // The list is created on demand so the appends below always have a target.
                if (program.RENVATECExecuteRecords == null)
                {
                    program.RENVATECExecuteRecords = new List<RENVATECExecuteRecord>();
                }

                var tempReports = GetProgramExecuteRecord(program, machine, startDate, endDate);

                if (tempReports != null)
                {
                    // OrderBy is a stable sort, so records with equal CreationDate keep their
                    // order of insertion. The property is then replaced with a new list, and a
                    // reference taken earlier still points to the old, unsorted list.
                    tempReports.ForEach(p => program.RENVATECExecuteRecords.Add(p));
                    ////将report感觉时间顺序排列，这样获取report的时候就是从小到大了
                    program.RENVATECExecuteRecords = program.RENVATECExecuteRecords.OrderBy(p => p.CreationDate).ToList();
                }
                this.logger.LogExit(logHeader);
            }
            catch (Exception e)
            {
                this.logger.LogExit(logHeader);
                throw;
            }
        }

        /// <summary>
        /// Same flow as the date-range overload, but the records are selected by serial number.
        /// </summary>
        public void SetProgramReportFile(RENVATECProgram program, RENVATECMachine machine, string serialNo)
        {
            var logHeader = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType?.FullName ?? string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                this.logger.LogEnter(logHeader);
                if (program == null || machine == null)
                {
                    this.logger.LogInfo("[LOG INFO RETURN] Null program or machine.");
                    this.logger.LogExit(logHeader);
                    return;
                }

                if (program.RENVATECExecuteRecords == null)
                {
                    program.RENVATECExecuteRecords = new List<RENVATECExecuteRecord>();
                }

                // A null result leaves the existing records and their order unchanged.
                List<RENVATECExecuteRecord> tempReports = this.GetProgramExecuteRecord(program, machine, serialNo);

                if (tempReports != null)
                {
                    tempReports.ForEach(p => program.RENVATECExecuteRecords.Add(p));

                    //将report感觉时间顺序排列，这样获取report的时候就是从小到大了
                    program.RENVATECExecuteRecords = program.RENVATECExecuteRecords.OrderBy(p => p.CreationDate).ToList();
                }
                this.logger.LogExit(logHeader);
            }
            catch (Exception e)
            {
                this.logger.LogExit(logHeader);
                throw;
            }
        }

        /// <summary>     
        /// SaveProgramVersion
        /// </summary>  
        /// <param >program</param >
        /// <returns>null</returns >
        public void SaveProgramVersion(RENVATECProgram program)
        {
            // A null program throws inside the try block, and the exception goes to ThrowException
            // like any other failure.
            try
            {
                // A new version object is named after the program. UpdateProgramVersion later
                // finds it by that same name.
                RENVATECProgramVersions programVersion = new RENVATECProgramVersions();
                programVersion.Name = program.Name;
                // _spfSessionData is passed by reference. Each method builds its own container, so
                // its changes are committed independently of other calls.
                ContainerObjectDictionary objectDictionary = new ContainerObjectDictionary(ref _spfSessionData);

                IObject saveObject = CreateNewObject(objectDictionary, programVersion);
                // If creation fails, the method returns silently and nothing is committed.
                if (saveObject == null)
                {
                    return;
                }

                // CopyTo writes the model's properties, here only the name, into the newly created
                // object before the relationship and the commit.
                programVersion.CopyTo(saveObject);

                // The version object is passed as the first end and the program as the second,
                // which is the orientation GetSameVersionPrograms reads with GetEnd1Object and
                // GetEnd2Objects.
                CreateRelationship(
                    objectDictionary,
                    "RENVATECProgramVersionsProgram",
                    saveObject,
                    GetObjectByRENVATECModel(program));

                // CommitChanges takes the class name of the version model. A non-null result is
                // used to refresh the local model after the save.
                IObject spfObject = CommitChanges(objectDictionary, GetClassName(programVersion));
                if (spfObject != null)
                {
                    programVersion.UpdateAfterSave(spfObject);
                }

            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        /// <summary>
        /// Links the program to an existing version object found by the program's name, so programs
        /// with the same name end up under one version. If no such version exists, nothing is
        /// linked or committed.
        /// </summary>
        public void UpdateProgramVersion(RENVATECProgram program)
        {
            try
            {
                ContainerObjectDictionary objectDictionary = new ContainerObjectDictionary(ref _spfSessionData);
                // The new, empty RENVATECProgramVersions carries no data of its own. The lookup
                // key is program.Name.
                IObject existedObject = GetObjectByModelName(program.Name, new RENVATECProgramVersions());
                if (existedObject == null)
                {
                    return;
                }

                CreateRelationship(
                    objectDictionary,
                    "RENVATECProgramVersionsProgram",
                    existedObject,
                    GetObjectByRENVATECModel(program));

                // Only the new relationship is in this container, so the commit adds the link and
                // changes no properties of the version object.
                objectDictionary.Commit();

            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        /// <summary>
        /// Creates a report object, stores its file, links it to its execute record and commits
        /// everything in one container, so a failure before the commit leaves nothing saved.
        /// </summary>
        public void Save(RENVATECReport renvatecModel)
        {
            try
            {
                ContainerObjectDictionary objectDictionary = new ContainerObjectDictionary(ref _spfSessionData);
                IObject saveObject = CreateNewObject(objectDictionary, renvatecModel);
                if (saveObject == null) return;
                // The file name is copied into the report property before CopyTo, so the stored
                // object carries it. Reversing the two steps would save the old value.
                if (renvatecModel.RENVATECFile != null)
                    renvatecModel.RENVATECReportReportFile = renvatecModel.RENVATECFile.FileName;
                renvatecModel.CopyTo(saveObject);
                // The attached file is saved through the same container with the Report file type,
                // so it is committed together with the report object.
                Save(renvatecModel.RENVATECFile, objectDictionary, saveObject, null, RENVATECFileType.Report);
                // The execute record is the first end and the report the second end of
                // RENVATECExecuteReport, so renvatecModel.RENVATECExecuteRecord must already be
                // set before Save is called.
                CreateRelationship(objectDictionary, "RENVATECExecuteReport", GetObjectByRENVATECModel(renvatecModel.RENVATECExecuteRecord), saveObject);
                objectDictionary.Commit();
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        public void Update(RENVATECReport renvatecModel)
        {
            try
            {
                ContainerObjectDictionary objectDictionary = new ContainerObjectDictionary(ref _spfSessionData);
                // The existing object is found by the model's UID. If it is missing, the method
                // returns without updating anything.
                IObject existedObject = GetObjectByModelUID(renvatecModel, true);
                if (existedObject == null) return;
                // Changed properties are applied through the container, and the commit on the next
                // line writes them.
                UpdateProperties(objectDictionary, renvatecModel, existedObject);
                objectDictionary.Commit();
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        public int GetProgramReportCount(RENVATECProgram program, RENVATECMachine machine)
        {
            try
            {
                // The count comes directly from GetReportCount for this program and machine.
                return GetReportCount(program, machine);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            // This return is reached only when ThrowException handles the exception without
            // rethrowing it, so callers then see 0.
            return 0;
        }


        /// <summary>
        /// 获取机台程序执行时间占比数据
        /// </summary>
        /// <param name="machineUID"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <returns></returns>
        private IList<RENVATECReportData> CreateMachineExecuteData(string machineUID, DateTime startDate, DateTime endDate)
        {
            IList<RENVATECReportData> reportDatalist = new List<RENVATECReportData>();
            // Returns one entry per routine name, giving its share of the total execution time and
            // its summed duration.
            List<RENVATECExecuteRecord> executeRecords = GetRENVATECExecuteRecords(machineUID, startDate, endDate);
            double totalTime = 0;
            Dictionary<String, double> executeInfos = new Dictionary<string, double>();
            foreach (RENVATECExecuteRecord executeRecord in executeRecords)
            {
                // Records with no routine name or with an unset start or end (DateTime.MinValue)
                // are left out of both the totals and the per-routine sums.
                if (string.IsNullOrEmpty(executeRecord.RENVATECExecuteRecordRoutineName)
                    || executeRecord.RENVATECExecuteRecordEndTime == DateTime.MinValue
                    || executeRecord.RENVATECExecuteRecordStartTime == DateTime.MinValue)
                {
                    continue;
                }
                TimeSpan span = executeRecord.RENVATECExecuteRecordEndTime - executeRecord.RENVATECExecuteRecordStartTime;
                totalTime += span.TotalSeconds;
                string name = executeRecord.RENVATECExecuteRecordRoutineName;
                // Durations are summed per routine name, so several runs of one routine form a
                // single slice. Name matching is the default ordinal, case-sensitive string
                // comparison.
                if (!executeInfos.ContainsKey(name))
                {
                    executeInfos.Add(name, span.TotalSeconds);
                }
                else
                {
                    executeInfos[name] += span.TotalSeconds;
                }
            }
            // With no usable records the total is zero. Returning early here avoids dividing by
            // zero below.
            if (totalTime == 0d || executeInfos.Count == 0)
            {
                return reportDatalist;
            }
            foreach (String item in executeInfos.Keys)
            {
                RENVATECReportData rpData = new RENVATECReportData();
                rpData.Name = item;
                // Example: routine A with 1800 s and routine B with 600 s give a total of 2400 s,
                // so A gets 75 and B gets 25. Each value is rounded to 2 decimals, so the sum can
                // miss 100 slightly.
                rpData.Data = Math.Round(executeInfos[item] / totalTime * 100, 2);
                // Convert.ToInt32 rounds the seconds to the nearest integer, with halves going to
                // even. TimeSpan.ToString then gives "00:30:00" for 1800 s, and a "d.hh:mm:ss"
                // form for 24 hours or more.
                TimeSpan spanItem = new TimeSpan(0, 0, 0, Convert.ToInt32(executeInfos[item]));
                rpData.Content = spanItem.ToString();
                reportDatalist.Add(rpData);
            }
            return reportDatalist;
        }


        /// <summary>
        /// 创建机台占用率饼图报表数据
        /// </summary>
        /// <param name="machineUID"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <param name="workTime"></param>
        /// <returns></returns>
        private IList<RENVATECReportData> CreateMachineUsingPieData(string machineUID, string startDate, string endDate, string workTime)
        {
            IList<RENVATECReportData> reportDatalist = new List<RENVATECReportData>();
            DateTime start = ConvertToLocal(startDate);
            DateTime end = ConvertToLocal(endDate);
            // The raw span is used only to reject a zero range. The denominator is replaced below
            // with the machine's valid queried seconds for the given work time.
            TimeSpan span = end - start;
            double totalSeconds = span.TotalSeconds;
            if (IsZero(totalSeconds))
            {
                return reportDatalist;
            }

            // A single machine is wrapped in a list because SetUtilizationsAndInprogressRecords
            // works on a list of machines.
            RENVATECMachine machine = new RENVATECMachine(machineUID);
            List<RENVATECMachine> machines = new List<RENVATECMachine> { machine };

            SetUtilizationsAndInprogressRecords(machines, start, end);
            totalSeconds = GetMachineValidQueriedSeconds(machine, start, end, workTime);
            RENVATECMachineStatusTimes statusTime = CreateMachineStatusTimes(machine);

            // Percentages come from the machine's status times measured against its valid working
            // seconds, not against the whole calendar range.
            return CreateMachineStatusPercentData(statusTime, totalSeconds);
        }


        /// <summary>
        /// 机台运行状态时间
        /// </summary>
        /// <param name="machineLoginKindRecords"></param>
        /// <returns></returns>
        private Dictionary<RENVATECMachineStates, double> CreateMachineStatusTimesByLogins(IList<RENVATECLoginKindRecord> machineLoginKindRecords)
        {
            if (machineLoginKindRecords == null)
            {
                // A null input gives null rather than a dictionary of zeros.
                return null;
            }
            List<RENVATECMachineStatusData> statusDatas = new List<RENVATECMachineStatusData>();
            foreach (RENVATECLoginKindRecord machineLoginKindRecord in machineLoginKindRecords)
            {
                List<RENVATECMachineStatusData> datas = CreateMachineStatusDatasInLogin(machineLoginKindRecord);
                if (datas.Count > 0)
                {
                    statusDatas.AddRange(datas);
                }
            }
            double idleTimes = 0d, executeTimes = 0d, errorTimes = 0d, usingTimes = 0d;
            foreach (RENVATECMachineStatusData item in statusDatas)
            {
                TimeSpan span = item.RENVATECStatusEndTime - item.RENVATECStatusStartTime;
                if (item.RENVATECMachineStatus == RENVATECMachineStates.Execute)
                {
                    executeTimes += span.TotalSeconds;
                }
                else if (item.RENVATECMachineStatus == RENVATECMachineStates.Error)
                {
                    errorTimes += span.TotalSeconds;
                }
                else if (item.RENVATECMachineStatus == RENVATECMachineStates.Using)
                {
                    usingTimes += span.TotalSeconds;
                }
                else if (item.RENVATECMachineStatus == RENVATECMachineStates.Idle)
                {
                    idleTimes += span.TotalSeconds;
                }
            }

            return new Dictionary<RENVATECMachineStates, double>
      {
        { RENVATECMachineStates.Execute, executeTimes },
        { RENVATECMachineStates.Error, errorTimes },
        { RENVATECMachineStates.Using, usingTimes },
        { RENVATECMachineStates.Idle, idleTimes }
      };
        }

        /// <summary>
        /// 把运行状况转换成报表数据
        /// </summary>
        /// <param name="statusTimes"></param>
        /// <param name="totalTime"></param>
        /// <returns></returns>
        private IList<RENVATECReportData> CreateMachineStatusPercentData(RENVATECMachineStatusTimes statusTimes, double totalTime)
        {
            double idle = statusTimes.IdleTime;
            double busy = statusTimes.BusyTime;
            double excepiton = statusTimes.ExceptionTime;
            IList<RENVATECReportData> reportDatalist = new List<RENVATECReportData>();

            // Power-down is the time not covered by idle, busy or exception time. Example: total
            // 36000 s, idle 7200, busy 18000 and exception 3600 leave 7200 s of power-down.
            double powerDown = totalTime - idle - busy - excepiton;
            // When the measured states exceed the total, power-down is set to 0 and the total
            // becomes their sum, so the other percentages still add up to about 100. Example:
            // total 3000 with a sum of 4000 gives a power-down of 0 over 4000.
            if (powerDown < 0d)
            {
                powerDown = 0;
                totalTime = idle + busy + excepiton;
            }



            RENVATECReportData rpPowerDownData = new RENVATECReportData();
            rpPowerDownData.Name = GetMachineStatusString(RENVATECMachineStates.PowerDown);
            // With the first example, power-down is 7200 / 36000, which gives 20.
            rpPowerDownData.Data = Math.Round(powerDown / totalTime * 100, 2);
            // After the clamp above, powerDown is never negative, so the PowerDown entry is always
            // added first and the Insert at index 1 below has a valid position.
            if (powerDown >= 0)
                reportDatalist.Add(rpPowerDownData);

            RENVATECReportData rpBusyData = new RENVATECReportData();
            rpBusyData.Name = GetMachineStatusString(RENVATECMachineStates.Execute);
            rpBusyData.Data = Math.Round(busy / totalTime * 100, 2);
            if (busy >= 0)
                reportDatalist.Add(rpBusyData);

            RENVATECReportData rpExceptionData = new RENVATECReportData();
            rpExceptionData.Name = GetMachineStatusString(RENVATECMachineStates.Error);
            rpExceptionData.Data = Math.Round(excepiton / totalTime * 100, 2);
            if (excepiton >= 0)
                reportDatalist.Add(rpExceptionData);

            RENVATECReportData rpIdleData = new RENVATECReportData();
            rpIdleData.Name = GetMachineStatusString(RENVATECMachineStates.Idle);//未确认，无论空闲或关机状态均为待机状态
            foreach (RENVATECReportData data in reportDatalist)
            {
                // Idle is not computed from its own seconds: it is 100 minus the other rounded
                // shares. Any rounding drift therefore ends up in Idle. With the example, 100 -
                // (20 + 50 + 10) gives 20.
                rpIdleData.Data += data.Data;
            }
            rpIdleData.Data = Math.Round(100 - rpIdleData.Data, 2);
            if (idle >= 0 && reportDatalist.Count > 0)
                reportDatalist.Insert(1, rpIdleData);
            return reportDatalist;
        }

        /// <summary>
        /// 机台获取当月时间线
        /// </summary>
        /// <param name="machines"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <returns></returns>
        private IList<RENVATECReportData> CreateMachinesTimeLineData(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate)
        {
            IList<RENVATECReportData> reportDatalist = new List<RENVATECReportData>();
            foreach (RENVATECMachine machine in machines)
            {
                IList<RENVATECReportData> reportDatas = CreateMachineTimeLineData(machine.UID, startDate, endDate);
                RENVATECReportData rpData = new RENVATECReportData();
                rpData.Name = machine.Name;
                // DataList and DataList1 are aligned by index: the n-th duration in hours belongs
                // to the n-th state name. double.ToString uses the current culture, so the decimal
                // separator may be a comma, which is why the list uses semicolons.
                rpData.DataList = String.Join(";", reportDatas.Select(p => p.Data.ToString()).ToArray());
                rpData.DataList1 = String.Join(";", reportDatas.Select(p => p.Name).ToArray());
                reportDatalist.Add(rpData);
            }
            return reportDatalist;
        }

        /// <summary>
        /// 机台运行状态时间线
        /// </summary>
        /// <param name="machineUID"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <returns></returns>
        private IList<RENVATECReportData> CreateMachineTimeLineData(string machineUID, DateTime startDate, DateTime endDate)
        {
            IList<RENVATECReportData> reportDatalist = new List<RENVATECReportData>();
            TimeSpan spanTotal = endDate - startDate;
            double totalSeconds = spanTotal.TotalSeconds;
            // A zero range gives an empty timeline.
            if (IsZero(totalSeconds))
            {
                return reportDatalist;
            }

            List<RENVATECLoginKindRecord> loginRecords = GetRENVATECLoginKindRecords(machineUID, startDate, endDate);
            if (loginRecords.Count == 0) //如果机台没有上线就视为待机
            {
                // A machine with no login records in the range becomes one PowerDown segment
                // covering the whole range, in hours rounded to 2 decimals. Example: a 10-hour
                // range gives 10.
                reportDatalist.Add(new RENVATECReportData(GetMachineStatusString(RENVATECMachineStates.PowerDown), Math.Round(totalSeconds / 3600, 2)));
                return reportDatalist;
            }

            List<RENVATECMachineStatusData> statusData = new List<RENVATECMachineStatusData>();
            // Status segments within each login come first, and the power-down gaps around and
            // between logins are added afterwards.
            foreach (RENVATECLoginKindRecord item in loginRecords)
            {
                List<RENVATECMachineStatusData> datas = CreateMachineStatusDatasInLogin(item);
                if (datas.Count > 0)
                {
                    statusData.AddRange(datas);
                }
            }

            // The gap logic reads the login list in time order: the first record's start, adjacent
            // pairs, then the last record's end. A login that starts before startDate adds no
            // leading gap.
            if ((loginRecords.FirstOrDefault()).RENVATECLoginKindRecordStartTime > startDate)
            {
                //在开始上线记录前的时间，是待机时间
                statusData.Add(new RENVATECMachineStatusData(startDate, (loginRecords.FirstOrDefault()).RENVATECLoginKindRecordStartTime,
                    RENVATECMachineStates.PowerDown));
            }

            //在上线记录之间的时间，是待机时间
            for (int i = 0; i < loginRecords.Count - 1; i++)
            {
                // Example: a range from 08:00 to 18:00 with logins from 09:00 to 12:00 and from
                // 13:00 to 17:00 adds PowerDown from 08:00 to 09:00 here for the leading gap, from
                // 12:00 to 13:00 for the gap between logins, and from 17:00 to 18:00 for the
                // trailing gap, each 1 hour.
                if (loginRecords[i].RENVATECLoginKindRecordEndTime < loginRecords[i + 1].RENVATECLoginKindRecordStartTime)
                {
                    statusData.Add(new RENVATECMachineStatusData(loginRecords[i].RENVATECLoginKindRecordEndTime,
                        loginRecords[i + 1].RENVATECLoginKindRecordStartTime, RENVATECMachineStates.PowerDown));
                }
            }

            if ((loginRecords.LastOrDefault()).RENVATECLoginKindRecordEndTime < endDate)
            {
                //在最后上线记录后的时间，是待机时间
                statusData.Add(new RENVATECMachineStatusData((loginRecords.LastOrDefault()).RENVATECLoginKindRecordEndTime, endDate, RENVATECMachineStates.PowerDown));
            }
            // Segments are ordered newest first by start time, so the returned timeline runs
            // backward from endDate.
            statusData = statusData.OrderByDescending(p => p.RENVATECStatusStartTime).ToList();
            foreach (RENVATECMachineStatusData item in statusData)
            {
                TimeSpan span = item.RENVATECStatusEndTime - item.RENVATECStatusStartTime;
                double spanTotal2 = span.TotalSeconds;
                // Segments of zero or negative length are dropped so they do not appear as empty
                // bars.
                if (spanTotal2 <= 0)
                {
                    continue;
                }
                RENVATECReportData rpData = new RENVATECReportData();
                rpData.Name = GetMachineStatusString(item.RENVATECMachineStatus);
                // Durations are in hours with 5 decimals. For example, 90 s gives 0.025.
                rpData.Data = Math.Round(spanTotal2 / 3600, 5);
                reportDatalist.Add(rpData);
            }
            return reportDatalist;
        }


        /// <summary>
        /// 获取机台综合报表数据
        /// </summary>
        /// <param name="machines"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <param name="workTime"></param>
        /// <returns></returns>
        private IList<RENVATECReportData> CreateMachineUsingRateData(List<RENVATECMachine> machines, String startDate, String endDate, string workTime)
        {
            List<RENVATECReportData> dataList = new List<RENVATECReportData>();
            DateTime start = ConvertToLocal(startDate);
            DateTime end = ConvertToLocal(endDate);
            TimeSpan span = end - start;
            double totalSeconds = span.TotalSeconds;
            if (IsZero(totalSeconds))
            {
                return dataList;
            }
            // Loads each machine's RENVATECUtilizations for the range, which the loop below reads.
            SetUtilizationsAndInprogressRecords(machines, start, end);

            foreach (RENVATECMachine machine in machines)
            {
                double totalSeconds2 = 0;
                double usingSeconds = 0;//以机台上线时间为基准
                // Adds login seconds and used seconds (execution plus using) over the stored
                // utilization records of this machine.
                foreach (RENVATECUtilization item in machine.RENVATECUtilizations)
                {
                    totalSeconds2 += item.TotalLoginTime;
                    usingSeconds += item.TotalExecutionTime + item.TotalUsingTime;
                }
                // A utilization built from the machine's login records is added to the stored
                // ones, so both sources count toward the rate.
                RENVATECUtilization utilization = CreateUtilizationByLoginRecords(machine);
                totalSeconds2 += utilization.TotalLoginTime;
                usingSeconds += utilization.TotalExecutionTime + utilization.TotalUsingTime;

                // totalSeconds is reassigned for every machine, because the valid working seconds
                // depend on that machine and on workTime.
                totalSeconds = GetMachineValidQueriedSeconds(machine, start, end, workTime);

                RENVATECReportData rpDataItem = CreateReportDataForMachineRate(machine, totalSeconds2, usingSeconds, totalSeconds);
                dataList.Add(rpDataItem);
            }
            return dataList;
        }


        /// <summary>
        /// 机台工时统计表
        /// </summary>
        /// <param name="machines"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <param name="workTime"></param>
        /// <returns></returns>
        private IList<RENVATECReportData> CreateMachineStatusHoursReport(List<RENVATECMachine> machines, String startDate, String endDate, string workTime)
        {
            List<RENVATECReportData> datas = new List<RENVATECReportData>();
            DateTime start = ConvertToLocal(startDate);
            DateTime end = ConvertToLocal(endDate);
            TimeSpan span = end - start;
            double totalSeconds = span.TotalSeconds;
            if (IsZero(totalSeconds))
            {
                return datas;
            }
            SetUtilizationsAndInprogressRecords(machines, start, end);
            foreach (RENVATECMachine machine in machines)
            {
                // Status times come from the data loaded by SetUtilizationsAndInprogressRecords
                // above, so that call must come first.
                RENVATECMachineStatusTimes statusTime = CreateMachineStatusTimes(machine);
                RENVATECReportData item = new RENVATECReportData
                {
                    Name = machine.Name
                };
                // Idle, busy and exception times are converted from seconds to hours with no
                // rounding.
                item.Data = statusTime.IdleTime / 3600;
                item.Data2 = statusTime.BusyTime / 3600;
                item.Data3 = statusTime.ExceptionTime / 3600;
                // Unused hours are the standard daily hours times the valid days, minus the login
                // hours. Example: 8 h over 5 days gives 40 h, and 144000 s of login (40 h) gives
                // 0.
                item.Data4 = machine.RENVATECMachineStandardTime * GetMachineValidQueriedDays(machine, start, end, 0) - statusTime.LoginTime / 3600;
                // More login time than planned would give a negative value, so it is clamped to 0.
                if (item.Data4 < 0)
                {
                    item.Data4 = 0;
                }
                // The machine's own production rate is used when its flag is set. Otherwise the
                // current factory's rate is used.
                item.Content = machine.RENVATECMachineProductionRateFlag ? machine.RENVATECMachineProductionRate : _currentRENVATECFactory.RENVATECFactoryProductionRate;
                datas.Add(item);
            }

            return datas;
        }

        /// <summary>
        /// 机台Oee
        /// </summary>
        /// <param name="machines"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <returns></returns>
        private IList<RENVATECOeeData> CreateMachinesOeeReportData(List<RENVATECMachine> machines, String startDate, String endDate)
        {
            List<RENVATECOeeData> datas = new List<RENVATECOeeData>();
            DateTime start = ConvertToLocal(startDate);
            DateTime end = ConvertToLocal(endDate);
            TimeSpan span = end - start;
            double totalSeconds = span.TotalSeconds;
            if (IsZero(totalSeconds))
            {
                return datas;
            }
            SetUtilizationsAndInprogressRecords(machines, start, end);
            machines.ForEach(machine =>
            {
                var statusTime = this.CreateMachineStatusTimes(machine);
                var oeeData = new RENVATECOeeData
                {
                    Name = machine.Name
                };

                // Work time is execute plus using seconds, and machine time is the standard hours
                // times valid days in seconds. Example: 8 h over 5 days is 144000 s, and 86400 s
                // of work give an availability of 60.
                var workTime = statusTime.ExecuteTime + statusTime.UsingTime;
                var usingTime = statusTime.BusyTime;
                var machineTime = machine.RENVATECMachineStandardTime * GetMachineValidQueriedDays(machine, start, end, 0) * 3600;

                // Values under 1e-06 count as zero, which gives 0 instead of a division by zero.
                // Math.Round with 0 digits rounds halves to even, so 62.5 becomes 62.
                oeeData.Availablity = Math.Abs(machineTime) < 1e-06 ? 0 : Math.Round(workTime / machineTime * 100, 0);
                // Performance is busy time over work time. Example: 64800 s busy out of 86400 s of
                // work gives 75.
                oeeData.Performance = Math.Abs(workTime) < 1e-06 ? 0 : Math.Round(usingTime / workTime * 100, 0);

                datas.Add(oeeData);

                // The same OEE object is also attached to the factory machine with the same name,
                // if one exists, so later reads through _currentRENVATECFactory see these values.
                var localMachine = _currentRENVATECFactory?.RENVATECMachines.FirstOrDefault(p => p.Name == machine.Name);
                if (localMachine != null)
                {
                    localMachine.RENVATECOeeData = oeeData;
                }
            });
            return datas;
        }

        /// <summary>
        /// 车间Oee
        /// </summary>
        /// <param name="factoryUid"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <returns></returns>
        private RENVATECOeeData CreateFactoryOeeReportData(string factoryUid, String startDate, String endDate)
        {
            RENVATECOeeData oeeData = new RENVATECOeeData();
            //如果车间不对
            if (factoryUid != this._currentRENVATECFactory.UID)
            {
                return oeeData;
            }
            else
            {

                DateTime start = ConvertToLocal(startDate);
                DateTime end = ConvertToLocal(endDate);
                TimeSpan span = end - start;
                double totalSeconds = span.TotalSeconds;
                if (IsZero(totalSeconds))
                {
                    return oeeData;
                }
                SetUtilizationsAndInprogressRecords(this._currentRENVATECFactory.RENVATECMachines.ToList<RENVATECMachine>(), start, end);
                double workTime = 0;
                double usingTime = 0;
                double machineTime = 0;
                // Times are summed over all machines before dividing, so the factory OEE is a
                // time-weighted ratio, not an average of machine percentages. Example: 60% of
                // 144000 s and 0% of 144000 s give 30.
                foreach (RENVATECMachine machine in this._currentRENVATECFactory.RENVATECMachines.ToList<RENVATECMachine>())
                {
                    var statusTime = CreateMachineStatusTimes(machine);
                    workTime += statusTime.ExecuteTime + statusTime.UsingTime;
                    usingTime += statusTime.BusyTime;
                    machineTime += machine.RENVATECMachineStandardTime * GetMachineValidQueriedDays(machine, start, end, 0) * 3600;
                }


                oeeData.Availablity = Math.Abs(machineTime) < 1e-06 ? 0 : Math.Round(workTime / machineTime * 100, 0);
                oeeData.Performance = Math.Abs(workTime) < 1e-06 ? 0 : Math.Round(usingTime / workTime * 100, 0);

                // The result is stored on the current factory as well as being returned.
                this._currentRENVATECFactory.RENVATECOeeData = oeeData;
                return oeeData;
            }

        }

        /// <summary>
        /// 机台运行状态效益
        /// </summary>
        /// <param name="machines"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <param name="workTime"></param>
        /// <returns></returns>
        private IList<RENVATECReportData> CreateMachineUsingEffectiveData(List<RENVATECMachine> machines, String startDate, String endDate, string workTime)
        {
            List<RENVATECReportData> datas = new List<RENVATECReportData>();
            DateTime start = ConvertToLocal(startDate);
            DateTime end = ConvertToLocal(endDate);
            TimeSpan span = end - start;
            double totalSeconds = span.TotalSeconds;
            if (IsZero(totalSeconds))
            {
                return datas;
            }
            SetUtilizationsAndInprogressRecords(machines, start, end);

            foreach (RENVATECMachine machine in machines)
            {
                RENVATECMachineStatusTimes statusTime = CreateMachineStatusTimes(machine);
                // Valid working seconds are recomputed for each machine, because they depend on
                // that machine and on workTime.
                totalSeconds = GetMachineValidQueriedSeconds(machine, start, end, workTime);
                // The report item is built from this machine's status times and its own valid
                // working seconds.
                RENVATECReportData item = CreateReportDataForMachineEffective(machine, statusTime, totalSeconds);
                datas.Add(item);
            }
            return datas;
        }
    }
}
