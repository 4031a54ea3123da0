/*
 * Manages data held on an SPF server session. It reconciles program–machine relationships, loads
 * programs, users, activity logs and file URLs, and builds chart, OEE and dashboard report data.
 * It also starts program download tasks and sends the logon requests for locking a user, sending a
 * reset code, resetting a password and checking Windows authentication. Relationship writes go
 * through a ContainerObjectDictionary built on _spfSessionData and are committed once at the end.
 * The matching in-memory relation lists on machine objects are changed alongside, so later reads
 * agree without reloading. Many public methods wrap a helper in try/catch and pass any exception
 * to ThrowException. The request-building methods create _spfConnection from host, site and client
 * only when none exists yet. _currentRENVATECFactory is the default scope for several reports.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Linq;
using System.Xml.Serialization;
using System.Globalization;
using NLog;

using SPF.Client;
using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;

using SPFCommon;

using RENVATECStrings.Properties;

using RENVATEC.Unity;

using IObject = SPF.Client.Schema.Interface.IObject;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        #region Public Methods

        /// <summary>
        /// Makes the program set of each given machine match the programs list. Programs on the
        /// machine but absent from the list lose their relation. Listed programs that
        /// GetProgramByUID can find and that are not yet on the machine gain one. Machines are
        /// found by Name and programs are matched by UID. Example: a machine holds A and B, the
        /// list is B and C, and C exists on the server; A is unlinked, C is linked and B is left
        /// alone. All machines share one container and one Commit.
        /// </summary>
        public void SetProgramsMachinesRel(List<RENVATECProgram> programs,
            List<RENVATECMachine> machines)
        {
            try
            {
                // A null or empty machine list does nothing. An empty but non-null program list is
                // not a no-op: every program on each listed machine is then unlinked, because
                // FirstOrDefault over an empty list finds no match.
                if (machines == null ||
                    machines.Count == 0 ||
                    programs == null)
                {
                    return;
                }

                var spfContainer = new ContainerObjectDictionary(ref _spfSessionData);

                foreach (var mac in machines)
                {
                    // A name that resolves to no machine is skipped without error. Only the
                    // machine returned by GetMachineByName is changed, never the caller's object.
                    var targetMac = GetMachineByName(mac.Name);
                    if (targetMac == null)
                    {
                        continue;
                    }

                    // Removals are collected here and applied after this loop, so RENVATECPrograms
                    // is not changed while it is being enumerated. The Contains check stops a
                    // program that appears twice on the machine from being deleted twice.
                    var delPrograms = new List<RENVATECProgram>();
                    foreach (var program in targetMac.RENVATECPrograms)
                    {
                        var tempProgram = programs.FirstOrDefault(p => p.UID == program.UID);
                        if (tempProgram == null &&
                            !delPrograms.Contains(program))
                        {
                            delPrograms.Add(program);
                        }
                    }
                    foreach (var relPro in delPrograms)
                    {
                        DeleteProgramMachineRel(spfContainer, relPro, targetMac);
                        // The local relation list is kept in step with the server change, so later
                        // reads of RENVATECPrograms on this machine see the new state without
                        // reloading.
                        var temp = targetMac.RENVATECMachineProgramRels.FirstOrDefault(p => p.RENVATECProgram.UID == relPro.UID);
                        if (temp != null)
                        {
                            targetMac.RENVATECMachineProgramRels.Remove(temp);
                        }
                    }

                    var addPrograms = new List<RENVATECProgram>();
                    foreach (var program in programs)
                    {
                        // A listed program is linked only if it is not already on this machine and
                        // GetProgramByUID still finds it. UIDs that resolve to nothing are
                        // skipped. The lookup runs for every listed program on every machine, even
                        // when the machine already holds that program.
                        var tempProgram = targetMac.RENVATECPrograms.FirstOrDefault(p => p.UID == program.UID);
                        var existProgram = GetProgramByUID(program.UID);
                        if (tempProgram == null &&
                            existProgram != null &&
                            !addPrograms.Contains(program))
                        {
                            addPrograms.Add(program);
                        }
                    }
                    foreach (var addPro in addPrograms)
                    {
                        // The server relation and the local RENVATECMachineProgramRel are created
                        // together. Both use the caller's program object, not the instance that
                        // GetProgramByUID returned.
                        CreateProgramMachineRel(spfContainer, addPro, targetMac);
                        var newRel = new RENVATECMachineProgramRel(targetMac, addPro);
                        targetMac.RENVATECMachineProgramRels.Add(newRel);
                    }
                }

                // One Commit covers every machine. It also runs when no relation changed.
                spfContainer.Commit();
            }
            catch (Exception e)
            {
                // The local relation lists are edited before Commit, so they may already differ
                // from the server when control reaches this point.
                ThrowException(e);
            }

            return;
        }

        /// <summary>
        /// Sets program-machine rel.
        /// </summary>
        /// <param name="programUID">program UID</param>
        /// <param name="machineUID">machine UID</param>
        /// <param name="isAddRelationship">if add/remove relationship </param>
        public void SetProgramMachineRel(string programUID, 
            string machineUID,
            bool isAddRelationship)
        {
            try
            {
                // Blank UIDs return at once, as do UIDs that resolve to no program or no machine.
                // In these cases no container is created and nothing is committed.
                if (string.IsNullOrEmpty(programUID) ||
                    string.IsNullOrEmpty(machineUID))
                {
                    return;
                }

                var program = GetProgramByUID(programUID);
                var machine = GetMachineByUID(machineUID);
                if (program == null ||
                    machine == null)
                {
                    return;
                }

                var spfContainer = new ContainerObjectDictionary(ref _spfSessionData);
                if (isAddRelationship)
                {
                    // Adding is idempotent. If the machine already has a relation with this
                    // program UID, the method returns before creating anything or calling Commit.
                    var programUids = machine.RENVATECMachineProgramRels.Where(p => p.RENVATECProgramUID == programUID);
                    var relExists = programUids.FirstOrDefault();
                    if (relExists != null)
                    {
                        return;
                    }

                    CreateProgramMachineRel(spfContainer, program, machine);

                    // The local relation is added next to the server-side create, so later reads
                    // of this machine see it without reloading.
                    RENVATECMachineProgramRel newRel = new RENVATECMachineProgramRel(machine, program);
                    machine.RENVATECMachineProgramRels.Add(newRel);
                }
                else
                {
                    // Removing a relation that is not on the machine is a no-op and also skips
                    // Commit. The match is made on RENVATECProgramUID, as in the add branch.
                    var programUids = machine.RENVATECMachineProgramRels.Where(p => p.RENVATECProgramUID == programUID);
                    var renvatecMachineProgramRel = programUids.FirstOrDefault();
                    if (renvatecMachineProgramRel == null)
                    {
                        return;
                    }

                    // The local entry that is removed is the exact relation object found above, so
                    // the server delete and the in-memory list stay paired.
                    DeleteProgramMachineRel(spfContainer, program, machine);
                    machine.RENVATECMachineProgramRels.Remove(renvatecMachineProgramRel);
                }

                spfContainer.Commit();
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return;
        }

        /// <summary>
        /// Refresh factory data.
        /// </summary>
        /// <param name="subFactoryUid">sub factory uid</param>
        public RENVATECFactory RefreshFactoryData(
            string subFactoryUid,
            bool bRefreshStatus)
        {
            try
            {
                // With no session or no current factory there is nothing to refresh, so null is
                // returned and no lock is taken.
                if (_spfSessionData == null ||
                    _currentRENVATECFactory == null)
                {
                    return null;
                }

                // An empty sub-factory UID means the current factory itself. Either way, the
                // object that is passed to the helpers and returned is always
                // _currentRENVATECFactory; only the UID used for scoping changes.
                var factoryUid = string.IsNullOrEmpty(subFactoryUid) ?
                    _currentRENVATECFactory.UID :
                    subFactoryUid;
                // Locking on the shared factory object serialises refreshes that go through this
                // method, so two callers cannot run the update on its machines at once. Other code
                // is held off only if it locks the same object.
                lock (_currentRENVATECFactory)
                {
                    // true calls SetFactoryMachineStatus and false calls SetFactoryMachines. Both
                    // get the same factory object and the UID chosen above.
                    if (bRefreshStatus)
                    {
                        SetFactoryMachineStatus(_currentRENVATECFactory, factoryUid);
                    }
                    else
                    {
                        SetFactoryMachines(_currentRENVATECFactory, factoryUid);
                    }
                    return _currentRENVATECFactory;
                }
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        /// <summary>
        /// Gets factory programs.
        /// </summary>
        public List<RENVATECProgram> GetFactoryPrograms()
        {
            var programs = new List<RENVATECProgram>();

            // Programs are fetched through _currentObjFactory's UID, not through
            // _currentRENVATECFactory. A null result gives an empty list. This method has no
            // try/catch, so exceptions reach the caller directly.
            var objDic = RENVATECFactoryGetRoutines(_currentObjFactory.UID);
            if (objDic == null)
            {
                return programs;
            }

            // The dictionary is walked with its own enumerator, and Value is read for each entry.
            var enumerator = objDic.GetEnumerator();
            while (enumerator.MoveNext())
            {
                var obj = enumerator.Value;
                // Only objects whose class definition is "RENVATECProgram" are kept. Any other routine
                // objects the server returns are ignored.
                if (obj == null ||
                    obj.ClassDefinitionUID != "RENVATECProgram")
                {
                    continue;
                }

                // The object that AddProgramToRepository returns is what goes into the list.
                // Callers therefore get that instance, not the one built from obj.
                var renvatecProgram = AddProgramToRepository(new RENVATECProgram(obj));
                programs.Add(renvatecProgram);
            }

            return programs;
        }

        /// <summary>
        /// Creates a machine using detail chart data.
        /// </summary>
        /// <param name="machineUID">machine uid</param>
        /// <param name="startDate">start date</param>
        /// <param name="endDate">end date</param>
        public IList<RENVATECReportData> CreateMachineUsingDetailChartData(string machineUID,
            DateTime startDate,
            DateTime endDate)
        {
            try
            {
                // A pass-through to CreateMachineExecuteData. null is returned only when control
                // gets past ThrowException.
                return CreateMachineExecuteData(machineUID, startDate, endDate);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }
        /// <summary>
        /// Creates a machine using detail text data.
        /// </summary>
        /// <param name="machineUID">machine uid</param>
        /// <param name="startDate">start date</param>
        /// <param name="endDate">end date</param>
        public IList<RENVATECExecuteRecord> CreateMachineUsingDetailTextData(string machineUID,
            DateTime startDate,
            DateTime endDate)
        {
            try
            {
                // The trailing true is a fixed flag that this text-data view always passes to
                // GetRENVATECExecuteRecords.
                return GetRENVATECExecuteRecords(machineUID, startDate, endDate, true);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Creates a machine using pie chart data.
        /// </summary>
        /// <param name="machineUID">machine UID</param>
        /// <param name="startDate">start date</param>
        /// <param name="endDate">end date</param>
        /// <param name="workTime">work time</param>
        public IList<RENVATECReportData> CreateMachineUsingPieChartData(string machineUID,
            string startDate,
            string endDate,
            string workTime)
        {
            try
            {
                // The dates and work time arrive as strings and are passed on unparsed. Unlike the
                // detail charts, this report does not take DateTime bounds.
                return CreateMachineUsingPieData(machineUID, startDate, endDate, workTime);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        /// <summary>
        /// Creates a machine status time line data.
        /// </summary>
        /// <param name="machineUID">machine UID</param>
        /// <param name="startDate">start date</param>
        /// <param name="endDate">end date</param>
        public IList<RENVATECReportData> CreateMachineStatusTimeLineData(string machineUID,
            DateTime startDate,
            DateTime endDate)
        {
            try
            {
                // An empty machine UID means every machine of the current factory. The as-cast
                // gives null if RENVATECMachines is not a List<RENVATECMachine>.
                if (string.IsNullOrEmpty(machineUID))
                {
                    return CreateMachinesTimeLineData(
                        _currentRENVATECFactory.RENVATECMachines as List<RENVATECMachine>,
                        startDate,
                        endDate);
                }

                // A single machine is wrapped in a one-element list, so both cases share
                // CreateMachinesTimeLineData. An unknown UID falls through to the null return,
                // just like a failure.
                var mac = GetMachineByUID(machineUID);
                if (mac != null)
                {
                    return CreateMachinesTimeLineData(new List<RENVATECMachine> { mac },
                        startDate,
                        endDate);
                }
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        /// <summary>
        /// Creates a machine using rate chart data.
        /// </summary>
        /// <param name="machines">machines</param>
        /// <param name="startDate">start date</param>
        /// <param name="endDate">end date</param>
        /// <param name="workTime">work time</param>
        public IList<RENVATECReportData> CreateMachineUsingRateChartData(List<RENVATECMachine> machines,
            string startDate,
            string endDate,
            string workTime)
        {
            try
            {
                // A pass-through. The machines list, even if null or empty, is handed on as given;
                // no default to the factory's machines happens here, unlike CreateMachinesOeeData.
                return CreateMachineUsingRateData(machines,
                    startDate,
                    endDate,
                    workTime);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        /// <summary>
        /// Creates a machine using effective chart data.
        /// </summary>
        /// <param name="machines">machines</param>
        /// <param name="startDate">start date</param>
        /// <param name="endDate">end date</param>
        /// <param name="workTime">work time</param>
        public IList<RENVATECReportData> CreateMachineUsingEffectiveChartData(List<RENVATECMachine> machines,
            string startDate,
            string endDate,
            string workTime)
        {
            try
            {
                // A pass-through with the same string-typed date and work-time arguments as the
                // rate chart.
                return CreateMachineUsingEffectiveData(machines,
                    startDate,
                    endDate,
                    workTime);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        public IList<RENVATECReportData> CreateMachineStatusHours(List<RENVATECMachine> machines,
            string startLocalDate,
            string endLocalDate,
            string workTime)
        {
            try
            {
                // The local date strings and the work time go unchanged to
                // CreateMachineStatusHoursReport.
                return CreateMachineStatusHoursReport(
                    machines,
                    startLocalDate,
                    endLocalDate,
                    workTime);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        /// <summary>
        /// Creates a machine OEE data.
        /// </summary>
        /// <param name="machines">machines</param>
        /// <param name="startLocalDate">start local date</param>
        /// <param name="endLocalDate">end local date</param>
        public IList<RENVATECOeeData> CreateMachinesOeeData(List<RENVATECMachine> machines,
            string startLocalDate,
            string endLocalDate)
        {
            try
            {
                // A null or empty machine list means every machine in the current factory. If the
                // factory's machine collection is not a List<RENVATECMachine>, the as-cast passes null
                // on.
                if (machines == null || 
                    machines.Count == 0)
                {
                    machines = _currentRENVATECFactory.RENVATECMachines as List<RENVATECMachine>;
                }

                return CreateMachinesOeeReportData(machines,
                    startLocalDate,
                    endLocalDate);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        /// <summary>
        /// Creates factory report data.
        /// </summary>
        /// <param name="factoryUid">factory UID</param>
        /// <param name="startLocalDate">start local date</param>
        /// <param name="endLocalDate">end local date</param>
        public RENVATECOeeData CreateFactoryOeeData(string factoryUid,
            string startLocalDate,
            string endLocalDate)
        {
            try
            {
                // A pass-through for one factory's OEE. factoryUid is not checked here.
                return CreateFactoryOeeReportData(factoryUid, startLocalDate, endLocalDate);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        /// <summary>
        /// Creates a performer chart data.
        /// </summary>
        /// <param name="users">users</param>
        /// <param name="startDate">start date</param>
        /// <param name="endDate">end date</param>
        /// <param name="workTimeUnit">work time unit</param>
        public IList<RENVATECReportData> CreateUserRateChartData(List<RENVATECUser> users,
            DateTime startDate,
            DateTime endDate,
            string workTimeUnit)
        {
            try
            {
                // User rate data takes DateTime bounds and a work-time unit string, where the
                // machine rate chart takes date strings.
                return CreateUserRateData(users,
                    startDate,
                    endDate,
                    workTimeUnit);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        /// <summary>
        /// Creates a measurement qualified chart data.
        /// </summary>
        /// <param name="machines">machines</param>
        /// <param name="startDate">start date</param>
        /// <param name="endDate">end date</param>
        public IList<RENVATECReportData> CreateMeasurementQualifiedChartData(List<RENVATECMachine> machines,
            DateTime startDate,
            DateTime endDate)
        {
            try
            {
                return CreateMeasQualifiedChartData(machines,
                    startDate,
                    endDate);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }
        public IList<RENVATECReportData> CreateMeasurementQualifiedChartDataByFilter(string dateFilter)
        {
            try
            {
                // The filter string goes straight to the helper and no dates are worked out here.
                // The factory performance methods below, by contrast, turn their filter into dates
                // first.
                return CreateMeasQualifiedChartDataByFilter(dateFilter);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }
        /// <summary>
        /// Pushes program to machines.
        /// </summary>
        public void RunProgramDownloadTask(bool isFilesInCurrentFactory, string programUID)
        {
            // Without a session no request is built or sent, and nothing is reported to the
            // caller.
            if (_spfSessionData == null)
            {
                return;
            }
            
            try
            {
                var programVersionServerRequest = new ServerRequest(
                    _spfSessionData, "RunProgramDownloadTask");

                // Factory scope wins when it is requested and the current factory has a UID; then
                // only FactoryUID is sent. In every other case the else branch runs. Example:
                // isFilesInCurrentFactory is true but there is no current factory, so the program
                // branch is taken.
                if (isFilesInCurrentFactory &&
                    _currentRENVATECFactory != null &&
                    !string.IsNullOrEmpty(_currentRENVATECFactory.UID))
                {
                    programVersionServerRequest.AddQueryElement("FactoryUID", _currentRENVATECFactory.UID);
                }
                else
                {
                    IObject editProgram = null;
                    if (!string.IsNullOrEmpty(programUID))
                    {
                        editProgram = GetProgramObjectByUID(programUID);
                    }

                    // If the UID is blank or resolves to no object, the request carries no program
                    // node. PushAllForMachine is still added.
                    if (editProgram != null)
                    {
                        programVersionServerRequest.AddQueryElement(editProgram.GetObjectNode());
                    }
                    // true.ToString() sends the text "True".
                    programVersionServerRequest.AddQueryElement("PushAllForMachine", true.ToString());
                }

                // The request is executed before ThrowServerReqException is given it, so any
                // server-reported error is raised through the catch below.
                programVersionServerRequest.Execute();
                ThrowServerReqException(programVersionServerRequest);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        /// <summary>
        /// Gets a given program data.
        /// </summary>
        /// <param name="programUidOrName">program uid or name</param>
        /// <param name="programVersion">program version</param>
        public RENVATECProgram GetProgramData(string programUidOrName, string programVersion)
        {
            // The argument is tried as a UID first, and only then as a name together with
            // programVersion. A name that also equals some program's UID therefore resolves by
            // UID, and the version is ignored.
            var program = GetProgramByUID(programUidOrName);
            if (program == null)
            {
                program = GetProgramByName(programUidOrName, programVersion);
            }

            if (program == null)
            {
                return null;
            }

            // Factory links and files are loaded into the program before its version flags are
            // set. There is no try/catch, so failures reach the caller.
            SetProgramFactoryRels(program);
            SetProgramFiles(program);

            // IsUpgradeVersion is reset to false on every call.
            program.IsUpgradeVersion = false;

            // The newest of the same-version programs is the one with the latest CreationDate, and
            // IsNewestVersion is true only if that is this program. Example: the set has creation
            // times 10 and 20 and this program is at 10, so the flag is false. A null or empty set
            // gives an empty UID and therefore false. On a tie, OrderByDescending keeps list
            // order, so the earlier entry wins.
            var sameVersionPrograms = GetSameVersionPrograms(program);
            var newesetProgramUid = sameVersionPrograms != null && sameVersionPrograms.Count > 0 ?
                sameVersionPrograms.OrderByDescending(p => p.CreationDate).FirstOrDefault().UID : "";

            if (!string.IsNullOrEmpty(newesetProgramUid) &&
                newesetProgramUid == program.UID)
            {
                program.IsNewestVersion = true;
            }
            else
            {
                program.IsNewestVersion = false;
            }

            return program;
        }

        /// <summary>
        /// Upgrades a program.
        /// </summary>
        /// <param name="program">program</param>
        /// <param name="programPictureFilePath">program picture file path</param>
        /// <param name="machine">machine</param>
        public void UpgradeProgram(RENVATECProgram program, string programPictureFilePath, RENVATECMachine machine)
        {
            // Creates the next version of a program and hands the machine over to it. Properties
            // are copied, the version number is raised and the new version is saved. File
            // references are copied and the new version is linked to the current factory. Finally
            // the machine's relation moves from the old program to the new one.
            RENVATECProgram newProgram = new RENVATECProgram();
            newProgram.CopyProperties(program);
            
            newProgram.FilePath = programPictureFilePath;
            // The first character is dropped and the rest must be an integer. Example: "v3"
            // becomes "3", then 4, then "v4". A non-numeric tail makes int.Parse throw, and
            // nothing in this method catches it.
            var strVersion = program.RENVATECProgramVersion.Substring(1, program.RENVATECProgramVersion.Length - 1);
            newProgram.RENVATECProgramVersion = "v" + (int.Parse(strVersion) + 1);
            // The publish time is in UTC, while the copied files below get local DateTime.Now.
            newProgram.RENVATECProgramPublishTime = DateTime.UtcNow;
            newProgram.IsNewestVersion = true;
            // Save runs first because SetProgramData finds the program again through
            // GetProgramByUID(newProgram.UID). If that lookup finds nothing, SetProgramData
            // returns without uploading.
            Save(newProgram);
            UpdateProgramVersion(newProgram);
            // restoreFiles is null, so every copied file is uploaded. The factories argument holds
            // only the current factory.
            SetProgramData(newProgram.UID, 
                CopyRENVATECFilesFromProgram(program) ?? new List<RENVATECFile>(), 
                null,
                new List<RENVATECFactory>{ _currentRENVATECFactory});

            // The relation swap uses its own container, committed separately from the saves above.
            // The old relation is deleted before the new one is created.
            var spfContainer = new ContainerObjectDictionary(ref _spfSessionData);

            DeleteProgramMachineRel(spfContainer, program, machine);
            CreateProgramMachineRel(spfContainer, newProgram, machine);

            spfContainer.Commit();
        }

        private List<RENVATECFile> CopyRENVATECFilesFromProgram(RENVATECProgram program)
        {
            // A program without files returns null rather than an empty list. UpgradeProgram
            // passes an empty list to SetProgramData in its place.
            if (program.RENVATECFiles == null)
            {
                return null;
            }
            // Each copy keeps FileName and DownLoadPath and also uses DownLoadPath as its server
            // path. It is marked IsNew and dated with local time.
            var files = new List<RENVATECFile>();
            foreach (var file in program.RENVATECFiles)
            {
                RENVATECFile newFile = new RENVATECFile();
                newFile.CreationDate = DateTime.Now;
                newFile.FileName = file.FileName;
                newFile.IsNew = true;
                newFile.DownLoadPath = file.DownLoadPath;
                newFile.FilePathOnRENVATECServer = file.DownLoadPath;
                files.Add(newFile);
            }
            return files;
        }

        /// <summary>
        /// Sets program data and files and restore original files.
        /// </summary>
        /// <param name="programUID">program uid</param>
        /// <param name="files">files</param>
        /// <param name="restoreFiles">restore files</param>
        /// <param name="factories">factories</param>
        public void SetProgramData(string programUID,
            List<RENVATECFile> files,
            List<RENVATECFile> restoreFiles,
            List<RENVATECFactory> factories)
        {
            // An unknown UID returns before any factory link or file is written.
            var program = GetProgramByUID(programUID);
            if (program == null)
            {
                return;
            }

            // Factory links are written before the file list is read.
            SetProgramFactoryRels(program, factories);

            var prosFiles = new List<RENVATECFile>();

            // Files are matched to restore entries by FileName alone. Example: files a, b and c
            // with restore entry b means a and c are uploaded, and b goes only to
            // RENVATECRoutineRestoreFiles.
            var restoreFilesStr = restoreFiles != null ?
                restoreFiles.Select(p => p.FileName).ToList() : new List<string>();

            // The files list is used without a null check, so a null list throws here after the
            // factory links have already been written.
            foreach (var file in files)
            {
                if (restoreFilesStr.Contains(file.FileName))
                {
                    continue;
                }

                prosFiles.Add(file);
            }

            // Upload runs before restore. restoreFiles may be null here and is passed on
            // unchanged.
            UploadProgramFiles(program, prosFiles);

            RENVATECRoutineRestoreFiles(program, restoreFiles);
        }

        /// <summary>
        /// Searches measurement report.
        /// </summary>
        /// <param name="machines">search condition -- machines</param>
        /// <param name="startDate">search condition --start date</param>
        /// <param name="endDate">search condition -- end date</param>
        public IList<RENVATECReport> SearchMeasurementReport(List<RENVATECMachine> machines, 
            DateTime startDate, 
            DateTime endDate)
        {
            // A thin pass-through with no try/catch, so helper exceptions reach the caller.
            return GetRENVATECReports(machines, startDate, endDate);
        }
        /// <summary>
        /// Searches measurement report.
        /// </summary>
        /// <param name="queryCount">search condition --query count</param>
        public IList<RENVATECReport> SearchMeasurementReportByCount(string queryCount)
        {
            // queryCount stays a string and is not parsed here.
            return GetRENVATECReportsByCount(queryCount);
        }
        /// <summary>
        /// Searches calibration result.
        /// </summary>
        /// <param name="queryCount">search condition --query count</param>
        public IList<RENVATECFile> SearchCalibrationResultsByCount(string machineUid, string queryCount)
        {
            // A pass-through. machineUid and queryCount go to the helper unchanged.
            return GetCalibrationResultsByCount(machineUid, queryCount);
        }
        /// <summary>
        /// Searches calibration result.
        /// </summary>
        public IList<RENVATECFile> SearchCalibrationResults(string machineUid, DateTime startDate, DateTime endDate)
        {
            // A pass-through with DateTime bounds for one machine's calibration results.
            return GetCalibrationResults(machineUid, startDate, endDate);
        }

        /// <summary>
        /// Gets model file url with treating on file synchronize.
        /// </summary>
        /// <param name="modelUid">report uid</param>
        /// <param name="isReport">is report or not</param>
        public string GetFileUrl(string modelUid, bool isReport)
        {
            // isReport chooses both the model wrapper and the attachment type. For a report it
            // uses a RENVATECReport file. Otherwise a RENVATECModel with a
            // RENVATECCalibrationResult file is used. The same false flag goes to
            // GetObjectByModelUID in both cases.
            IObject obj = isReport ? 
                GetObjectByModelUID(new RENVATECReport(modelUid), false) : 
                GetObjectByModelUID(new RENVATECModel(modelUid), false);

            // A missing model object or a missing attachment gives string.Empty, never null.
            if (obj == null)
            {
                return string.Empty;
            }

            var file = GetAttachedFileObject(obj, 
                isReport ? RENVATECFileType.RENVATECReport : RENVATECFileType.RENVATECCalibrationResult);
            if (file == null)
            {
                return string.Empty;
            }

            // PrepareForView is called on the file before its URL is read and returned.
            file.PrepareForView();
            return file.URL;
        }

        /// <summary>
        /// Gets document file url with treating on file synchronize.
        /// </summary>
        /// <param name="documentUid">report uid</param>
        public string GetDocumentFileURL(string documentUid)
        {
            // Follows the same steps as GetFileUrl, but for a product document and its General
            // attachment. It also returns string.Empty when the object or file is missing.
            IObject obj = GetObjectByModelUID(new RENVATECProdDocument(documentUid), false);

            if (obj == null)
            {
                return string.Empty;
            }

            var file = GetAttachedFileObject(obj, RENVATECFileType.General);
            if (file == null)
            {
                return string.Empty;
            }

            file.PrepareForView();
            return file.URL;
        }

        public void SetUserFactoryRestrict(string userUID, List<RENVATECFactory> factories)
        {
            // An unknown user UID is a silent no-op. Otherwise the factories list goes to
            // SetUserFactoryRels as given.
            var user = GetUserByUID(userUID);
            if (user == null)
            {
                return;
            }
            SetUserFactoryRels(user, factories);
        }

        /// <summary>
        /// Gets user data.
        /// </summary>
        public RENVATECUser GetUserData(string userUidOrName)
        {
            // Without a session no lookup is tried.
            if(_spfSessionData == null)
            {
                return null;
            }

            RENVATECUser user = null;
            // Lookups are tried in order: an empty argument means the session's own user; then the
            // argument is tried as a UID, and then as a name. Each step runs only if the earlier
            // ones found nothing. So an empty argument whose session user is not found goes on to
            // both lookups with that empty value.
            if (string.IsNullOrEmpty(userUidOrName))
            {
                user = GetUserByUID(_spfSessionData.User.IObject.UID);
            }

            if (user == null)
            {
                user = GetUserByUID(userUidOrName);
            }

            if (user == null)
            {
                user = GetUserByName(userUidOrName);
            }

            if (user == null)
            {
                return null;
            }
            
            // SetUserData is applied to the found user before it is returned.
            SetUserData(user);

            return user;
        }

        public IList<RENVATECActivity> SearchLogData(DateTime startDate, 
            DateTime endDate,
            List<RENVATECUser> users,
            string keyword)
        {
            // A null reply, or one without a root element, returns null rather than an empty list.
            var data = RENVATECGetActivities(startDate, endDate, users, keyword);
            if (data == null || 
                data.DocumentElement == null)
            {
                return null;
            }

            // Only the first child of the reply document is read, and it must be named
            // "RENVATECActivities". Any other shape returns null rather than an empty list.
            var docNodes = data.DocumentElement.ChildNodes;
            XmlNode actsNode = null;
            if (docNodes.Count > 0)
            {
                actsNode = docNodes[0];
            }
            if (actsNode == null ||
                actsNode.Name != "RENVATECActivities")
            {
                return null;
            }

            // A RENVATECActivities node with no valid entries gives an empty list, not null. The
            // list keeps the reply's node order.
            var renvatecActivities = new List<RENVATECActivity>();
            foreach (XmlNode node in actsNode.ChildNodes)
            {
                // Entries that are not named "RENVATECActivity", or that carry no attributes, are
                // skipped because their properties are read from attributes.
                if (node.Name != "RENVATECActivity" ||
                    node.Attributes == null)
                {
                    continue;
                }

                var renvatecAct = new RENVATECActivity();
                renvatecAct.SetProperties(node);
                renvatecActivities.Add(renvatecAct);
            }

            return renvatecActivities;
        }

        /// <summary>
        /// Asks the server to lock a user account with a ValidateUser request whose UserAction is
        /// RENVATECLockRENVATECUser. Only a connection is needed, not a logged-in session. The
        /// reply is not read, and there is no try/catch, so errors from SubmitSPFRequest reach the
        /// caller.
        /// </summary>
        public void LockUser(string userName,
            string serverHost,
            string siteName,
            RENVATECClient renvatecClient)
        {
            // Host, site and client are used only when no connection exists yet. An existing
            // _spfConnection is reused even if these arguments differ.
            if (_spfConnection == null)
            {
                _spfConnection = CreateSPFConnection(serverHost, siteName, renvatecClient);
            }

            // If no connection could be made, nothing is sent and the caller is not told.
            if (_spfConnection == null)
            {
                return;
            }

            var queryDoc = new XmlDocument();
            var queryRootNode = queryDoc.AppendChild(queryDoc.CreateElement("Query"));

            // The null-conditional and the as-cast mean a null root or a non-element result ends
            // the method without sending.
            var sessionInfoEle =
                (queryRootNode?.AppendChild(queryDoc.CreateElement("SessionInfo"))) as
                    XmlElement;
            if (sessionInfoEle == null)
            {
                return;
            }
            // The SessionInfo block with OrigMethodName "::" and an empty CalledFromDialog is
            // built the same way in every ValidateUser-style request here.
            sessionInfoEle.AppendChild(queryDoc.CreateElement("OrigMethodName")).InnerText = "::";
            sessionInfoEle.AppendChild(queryDoc.CreateElement("CalledFromDialog")).InnerText = "";

            queryRootNode.AppendChild(queryDoc.CreateElement("Method")).InnerText = "ValidateUser";
            queryRootNode.AppendChild(queryDoc.CreateElement("UserAction")).InnerText = "RENVATECLockRENVATECUser";
            queryRootNode.AppendChild(queryDoc.CreateElement("UserName")).InnerText = userName;

            // The client's current culture name, such as en-US, is sent as ClientLocale.
            queryRootNode.AppendChild(queryDoc.CreateElement("ClientLocale")).InnerText = CultureInfo.CurrentCulture.Name;

            SubmitSPFRequest(_spfConnection, queryDoc, _spfConnection.HttpSubmitTimeout);
        }
        /// <summary>
        /// Sends the same ValidateUser request layout as LockUser but with UserAction
        /// SendResetCode. Unlike LockUser, failures go to ThrowException.
        /// </summary>
        public void SendVerification(string userName,
            string serverHost,
            string siteName,
            RENVATECClient renvatecClient)
        {
            try
            {
                if (_spfConnection == null)
                {
                    _spfConnection = CreateSPFConnection(serverHost, siteName, renvatecClient);
                }
                if (_spfConnection == null)
                {
                    return;
                }

                var queryDoc = new XmlDocument();
                var queryRootNode = queryDoc.AppendChild(queryDoc.CreateElement("Query"));

                var sessionInfoEle =
                    (queryRootNode?.AppendChild(queryDoc.CreateElement("SessionInfo"))) as
                        XmlElement;
                if (sessionInfoEle == null)
                {
                    return;
                }
                sessionInfoEle.AppendChild(queryDoc.CreateElement("OrigMethodName")).InnerText = "::";
                sessionInfoEle.AppendChild(queryDoc.CreateElement("CalledFromDialog")).InnerText = "";

                queryRootNode.AppendChild(queryDoc.CreateElement("Method")).InnerText = "ValidateUser";
                queryRootNode.AppendChild(queryDoc.CreateElement("UserAction")).InnerText = "SendResetCode";
                queryRootNode.AppendChild(queryDoc.CreateElement("UserName")).InnerText = userName;

                queryRootNode.AppendChild(queryDoc.CreateElement("ClientLocale")).InnerText = CultureInfo.CurrentCulture.Name;

                SubmitSPFRequest(_spfConnection, queryDoc, _spfConnection.HttpSubmitTimeout);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }
        /// <summary>
        /// Sends UserAction ResetPassword with ResetCode and NewPassword elements. The request
        /// carries no UserName element. It reuses or creates the connection in the same way as
        /// LockUser.
        /// </summary>
        public void ResetPasswordByVerification(string verificationCode,
            string newPassword,
            string serverHost,
            string siteName,
            RENVATECClient renvatecClient)
        {
            try
            {
                if (_spfConnection == null)
                {
                    _spfConnection = CreateSPFConnection(serverHost, siteName, renvatecClient);
                }
                if (_spfConnection == null)
                {
                    return;
                }

                var queryDoc = new XmlDocument();
                var queryRootNode = queryDoc.AppendChild(queryDoc.CreateElement("Query"));

                var sessionInfoEle =
                    (queryRootNode?.AppendChild(queryDoc.CreateElement("SessionInfo"))) as
                        XmlElement;
                if (sessionInfoEle == null)
                {
                    return;
                }
                sessionInfoEle.AppendChild(queryDoc.CreateElement("OrigMethodName")).InnerText = "::";
                sessionInfoEle.AppendChild(queryDoc.CreateElement("CalledFromDialog")).InnerText = "";

                queryRootNode.AppendChild(queryDoc.CreateElement("Method")).InnerText = "ValidateUser";
                queryRootNode.AppendChild(queryDoc.CreateElement("UserAction")).InnerText = "ResetPassword";
                queryRootNode.AppendChild(queryDoc.CreateElement("ResetCode")).InnerText = verificationCode;
                queryRootNode.AppendChild(queryDoc.CreateElement("NewPassword")).InnerText = newPassword;
                queryRootNode.AppendChild(queryDoc.CreateElement("ClientLocale")).InnerText = CultureInfo.CurrentCulture.Name;

                SubmitSPFRequest(_spfConnection, queryDoc, _spfConnection.HttpSubmitTimeout);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }

        /// <summary>
        /// Gets program's terminated files.
        /// </summary>
        /// <param name="programUID">program uid</param>
        public IList<RENVATECFile> GetProgramTerminatedFiles(string programUID)
        {
            IList<RENVATECFile> terminatedFiles = new List<RENVATECFile>();
            // A null result gives an empty list. The foreach casts each element to
            // StructuredObject, and its IObject is wrapped in a RENVATECFile in the order
            // returned.
            var structObjs = RENVATECRoutineGetTerminatedFiles(programUID);
            if (structObjs == null)
            {
                return terminatedFiles;
            }

            foreach (StructuredObject structObj in structObjs)
            {
                RENVATECFile file = new RENVATECFile(structObj.IObject);
                terminatedFiles.Add(file);
            }

            return terminatedFiles;
        }

        #region Logon

        /// <summary>
        /// Determines whether is SPF Windows authenticated.
        /// </summary>
        /// <param name="serverHost">server host</param>
        /// <param name="siteName">site name</param>
        /// <param name="renvatecClient">renvatec client</param>
        public bool IsSPFWindowsAuthenticated(
            string serverHost,
            string siteName,
            RENVATECClient renvatecClient)
        {
            // result starts as false. Any exception returns result as it stood at that moment, so
            // failures normally read as not authenticated.
            var result = false;
            try
            {
                // If creation yields null, the first use of _spfConnection below throws and the
                // catch returns false.
                if (_spfConnection == null)
                {
                    _spfConnection = CreateSPFConnection(serverHost, siteName, renvatecClient);
                }

                // A cached IsSPFWindowsAuthenticatedMode skips the server call. Its ToString must
                // parse as a boolean; otherwise Boolean.Parse throws and the catch returns false.
                if (IsSPFWindowsAuthenticatedMode != null)
                {
                    return Boolean.Parse(IsSPFWindowsAuthenticatedMode.ToString());
                }

                var queryDoc = new XmlDocument();
                var queryRootNode = queryDoc.AppendChild(queryDoc.CreateElement("Query"));

                var sessionInfoEle =
                    (XmlElement)(queryRootNode?.AppendChild(queryDoc.CreateElement("SessionInfo")));
                sessionInfoEle.AppendChild(queryDoc.CreateElement("OrigMethodName")).InnerText = "::";
                sessionInfoEle.AppendChild(queryDoc.CreateElement("CalledFromDialog")).InnerText = "";

                queryRootNode.AppendChild(queryDoc.CreateElement("Method")).InnerText =
                    "RENVATECIsAuthenticated";
                queryRootNode.AppendChild(queryDoc.CreateElement("ClientLocale")).InnerText =
                    CultureInfo.CurrentCulture.Name;
                var replyDoc = SubmitSPFRequest(_spfConnection, queryDoc, _spfConnection.HttpSubmitTimeout);
                // The XPath finds Reply at any depth. A missing IsAuthenticated node or text that
                // is not a boolean leaves result false.
                var workStatus = replyDoc.SelectSingleNode(".//Reply/IsAuthenticated");
                if (workStatus != null)
                {
                    Boolean.TryParse(workStatus.InnerText, out result);
                }
                // A present but empty AuthenticationType overrides a true IsAuthenticated; an
                // absent AuthenticationType node leaves result true. Example: IsAuthenticated
                // "true" with AuthenticationType "" gives false, while a non-empty type gives
                // true.
                if (result)
                {
                    workStatus = replyDoc.SelectSingleNode(".//Reply/AuthenticationType");
                    if (workStatus != null && string.IsNullOrEmpty(workStatus.InnerText))
                    {
                        result = false;
                    }
                }
            }
            catch (Exception)
            {
                return result;
            }

            return result;
        }

        #endregion Logon

        public IList<RENVATECFactory> CreateFactoriesDashboardReportData(string dateFilter)
        {
            try
            {
                // A pass-through. The raw filter string goes to GetFactoriesWithReportData.
                return GetFactoriesWithReportData(dateFilter);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        public IList<RENVATECReportData> CreateDevicePerformanceDataForFactories(string dateFilter)
        {
            try
            {
                // The DateTime.Now start values are replaced through the out parameters.
                // dateFilter is passed by ref, so CalculateDateByFilter may rewrite it, but the
                // rewritten value is not used afterwards.
                DateTime startDate = DateTime.Now;
                DateTime endDate = DateTime.Now;

                CalculateDateByFilter(ref dateFilter, out startDate, out endDate);

                // This calls the DateTime overload of the same name, not this method again.
                return CreateDevicePerformanceDataForFactories(startDate, endDate);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        public IList<RENVATECReportData> CreateOperatorPerformanceDataForFactories(string dateFilter)
        {
            try
            {
                DateTime startDate = DateTime.Now;
                DateTime endDate = DateTime.Now;

                CalculateDateByFilter(ref dateFilter, out startDate, out endDate);

                // This resolves to the DateTime overload, not this string-filter method.
                return CreateOperatorPerformanceDataForFactories(startDate, endDate);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }

            return null;
        }

        /// <summary>
        /// Uploads machine status xml file to RENVATEC Primary Server.
        /// </summary>
        /// <param name="factoryName">factory name</param>
        /// <param name="machineName">machine name</param>
        /// <param name="nodMachineStatusRecord">machine status node</param>
        public void UploadMachineStatusXMLFileToServer(string factoryName,
            string machineName,
            XmlNode nodMachineStatusRecord)
        {
            // Blank names or a null node return without error. The node is handed in memory to
            // RENVATECAssetDataLoader, and no file is written here.
            if(string.IsNullOrEmpty(factoryName) ||
                string.IsNullOrEmpty(machineName) ||
                nodMachineStatusRecord == null)
            {
                return;
            }
            RENVATECAssetDataLoader(factoryName, machineName, nodMachineStatusRecord);
        }

        /// <summary>
        /// Uploads file to SPF sever.
        /// </summary>
        /// <param name="strFilePathToUpload">file </param>
        public void UploadFileToServer(string strFilePathToUpload)
        {
            // A blank path, or a path with no existing file, returns without error or upload.
            if (string.IsNullOrEmpty(strFilePathToUpload) ||
                !File.Exists( strFilePathToUpload))
            {
                return;
            }

            // A local SPFFile object is created on the session with empty strings for the
            // remaining arguments. Its ISPFFile interface is then taken by name from Interfaces.
            var spfFile = (ISPFFile)SPF.Client.Schema.Utilities.CreateObjectLocally(
                _spfSessionData, "SPFFile", "", "", "", "").Interfaces["ISPFFile"];
            var fi = new FileInfo(strFilePathToUpload);
            // The local file info is set before UploadToSPFServer, so the upload has a file to
            // send.
            spfFile.SetFileInfo(fi);
            spfFile.UploadToSPFServer();
        }

        /// <summary>
        /// Checks out the current feature license.
        /// </summary>
        public bool CheckoutLicense(RENVATECLicType lic)
        {
            // The license enum is passed as its integer value, and the helper's bool is returned
            // unchanged.
            return FeatureLicenseCheckOut((int)lic);
        }

        /// <summary>
        /// Checks in the current feature license.
        /// </summary>
        public bool CheckinLicense(RENVATECLicType lic)
        {
            // Mirrors CheckoutLicense: the enum goes in as its integer value and the bool comes
            // back unchanged.
            return FeatureLicenseCheckIn((int)lic);
        }

        public List<RENVATECWorkflow> GetWorkflows()
        {
            return GetInProgressWorkflowsReport();
        }

        public List<RENVATECWorkflow> GetCompletedWorkflows(DateTime startDate, DateTime endDate, string workflowName)
        {
            return GetCompletedWorkflowsReport(startDate, endDate, workflowName);
        }

        public List<RENVATECWorkflowStep> GetWorkflowSteps(string workflowUid, bool isCompletedWorkflow, bool isAllowEdit)
        {
            // isAllowEdit takes precedence, so true/true still returns the edit form. The
            // view-only form is used only when both flags are false.
            if (isAllowEdit)
            {
                return GetWorkflowForEdit(workflowUid);
            }

            if (isCompletedWorkflow)
            {
                return GetCompletedWorkflowSteps(workflowUid);
            }
            
            return GetWorkflowForView(workflowUid);
        }

        public void RelocateMachineToFactory(string machineUid, string factoryUid, string newMachineName)
        {
            // A machine in use is refused with SmartQualityException and is not moved.
            // SetCurrentLanguage(_cultureName) runs first, so the message is read from Resources
            // after the language change.
            if (IsMachineInUse(machineUid))
            {
                RENVATECApplication.Current.SetCurrentLanguage(_cultureName);
                throw new SmartQualityException(Resources.Dao_MachineInUse);
            }
            RENVATECMoveMachine(machineUid, factoryUid, newMachineName);
        }

        #endregion

        #region Private Methods
        private void UpdateProperties(ContainerObjectDictionary spfContainer,
            RENVATECModel renvatecModel, 
            IObject objModel)
        {
            // Null arguments make this a no-op.
            if (spfContainer == null ||
                renvatecModel == null ||
                objModel == null)
            {
                return;
            }

            // objModel joins the container only when renvatecModel.CopyTo(objModel) returns true.
            // A false result leaves the container, and so the next Commit, without it.
            if (renvatecModel.CopyTo(objModel))
            {
                spfContainer.Add(objModel);
            }
        }

        private List<IObject> FindRENVATECObjectsByInterface(object renvatecModel)
        {
            // The model is mapped to its interface name, and the two-argument overload is called
            // with an empty string as the second argument.
            return FindRENVATECObjectsByInterface(GetInterfaceName(renvatecModel), "");
        }

        #endregion
    }
}
