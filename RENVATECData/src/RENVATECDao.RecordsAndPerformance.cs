/*
 * Turns SPF client query results (StructuredObject trees) and XML documents into report entities
 * for machines, users and factories: login sessions with their runs, exceptions, idle and using
 * periods; a machine's runs with their programs; report file lists and pass/fail counts per time
 * unit; factory machine-state counts; and device and operator performance figures. The
 * Validate*Date methods are a shared filter that most tree walkers apply before keeping a timed
 * record. They drop records that do not overlap the range and clip kept ones in place, closing an
 * open end at the earlier of now and endDate, so callers get mutated entities with times inside
 * the range. Data comes from RENVATEC* query methods of this class, and rate arithmetic is left to
 * helpers such as CreateReportDataForMachineRate. Most readers turn an empty query into an empty
 * list, but the XML readers and the factory-status readers return null instead. The Set* methods
 * update the caller's machine list in place, matched by UID.
 */
namespace RENVATEC.Data
{
    #region Using Directives
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Xml;

    using SPF.Client;
    using SPF.Client.Schema.Collection;
    using SPF.Client.Schema.Model;

    using RENVATEC.Data.Entities;
    using RENVATEC.Utility;
    #endregion

    public partial class RENVATECDao
    {
        #region Get RENVATECLoginKindRecord Records
        /// <summary>
        /// Walks the direct children of a node and returns one entry per RENVATECLoginKindRecord
        /// child that overlaps the range, with its runs, exceptions, idle records and using records
        /// attached. Each kept record has already been clipped in place by the matching Validate
        /// method. A null node or a node without children gives an empty list, and children of
        /// other classes are ignored.
        /// </summary>
        private List<RENVATECLoginKindRecord> GetRENVATECLoginKindRecords(StructuredObject lobjRecordLevel1, DateTime startDate, DateTime endDate)
        {
            List<RENVATECLoginKindRecord> loginRecords = new List<RENVATECLoginKindRecord>();

            if (lobjRecordLevel1 == null || lobjRecordLevel1.Children == null)
            {
                return loginRecords;
            }

            foreach (StructuredObject lobjRecord in lobjRecordLevel1.Children)
            {
                //
                // RENVATEC Login Kind Record (RENVATECLoginKindRecord)
                //
                if (lobjRecord.IObject.ClassDefinitionUID == "RENVATECLoginKindRecord")
                {
                    RENVATECLoginKindRecord kindRecord = new RENVATECLoginKindRecord(lobjRecord.IObject);
                    // Read before ValidateLoginRecordDate runs, because that call replaces an open
                    // (MinValue) end with now or endDate; kindEndTime therefore still shows
                    // whether the session was open in the stored data.
                    DateTime kindEndTime = kindRecord.RENVATECLoginKindRecordEndTime;
                    if (ValidateLoginRecordDate(kindRecord, startDate, endDate))
                    {
                        loginRecords.Add(kindRecord);

                        // Runs that are open while their session is also open. They are collected
                        // before their own date check, so this list can also hold runs that the
                        // check later rejects.
                        List<RENVATECExecuteRecord> ongoingERecords = new List<RENVATECExecuteRecord>();
                        
                        foreach (StructuredObject executeRecordObject in lobjRecord.Children)
                        {
                            if (executeRecordObject.IObject.ClassDefinitionUID == "RENVATECExecuteRecord")
                            {
                                RENVATECExecuteRecord executeRecord = new RENVATECExecuteRecord(executeRecordObject.IObject);

                                // Both ends still unset: a run still going inside a session still
                                // going.
                                if(kindEndTime == DateTime.MinValue && executeRecord.RENVATECExecuteRecordEndTime == DateTime.MinValue)
                                {
                                    ongoingERecords.Add(executeRecord);
                                }

                                // A closed session keeps only closed runs, so an open run under a
                                // closed session is skipped along with its exceptions and idle
                                // records. An open session keeps runs of both kinds.
                                if(kindEndTime == DateTime.MinValue
                                    || executeRecord.RENVATECExecuteRecordEndTime != DateTime.MinValue)
                                {
                                    // The check clips the run's times in place, which also changes
                                    // the start time used later to order the ongoing runs.
                                    if(ValidateExecuteRecordDate(executeRecord, startDate, endDate))
                                    {
                                        kindRecord.RENVATECExecuteRecords.Add(executeRecord);

                                        // Exceptions and idle periods nested under a run are read
                                        // only when the run itself was kept, and each gets its own
                                        // date check.
                                        foreach (StructuredObject eObject in executeRecordObject.Children)
                                        {
                                            if (eObject.IObject.ClassDefinitionUID == "RENVATECException")
                                            {
                                                RENVATECException exceptionRecord = new RENVATECException(eObject.IObject);

                                                if (ValidateExceptionDate(exceptionRecord, startDate, endDate))
                                                {
                                                    executeRecord.RENVATECExceptions.Add(exceptionRecord);
                                                }
                                            }
                                            else if (eObject.IObject.ClassDefinitionUID == "RENVATECExecuteIdleRecord")
                                            {
                                                RENVATECExecuteIdleRecord executeIdleRecord = new RENVATECExecuteIdleRecord(eObject.IObject);

                                                if (ValidateExecuteIdleDate(executeIdleRecord, startDate, endDate))
                                                {
                                                    executeRecord.RENVATECExecuteIdleRecords.Add(executeIdleRecord);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            else if (executeRecordObject.IObject.ClassDefinitionUID == "RENVATECException")
                            {
                                // An exception directly under the session, rather than under a
                                // run, is attached to the session.
                                RENVATECException exceptionRecord = new RENVATECException(executeRecordObject.IObject);

                                if (ValidateExceptionDate(exceptionRecord, startDate, endDate))
                                {
                                    kindRecord.RENVATECExceptions.Add(exceptionRecord);
                                }
                            }
                            else if (executeRecordObject.IObject.ClassDefinitionUID == "RENVATECUsingRecord")
                            {
                                RENVATECUsingRecord usingRecord = new RENVATECUsingRecord(executeRecordObject.IObject);

                                if (ValidateUsingRecordDate(usingRecord, startDate, endDate))
                                {
                                    kindRecord.RENVATECUsingRecords.Add(usingRecord);
                                }
                            }
                        }

                        // When several runs are open at once, only the one with the earliest start
                        // stays; the others are removed from the session. For example, open runs
                        // starting at 09:00 and 10:15 in a range starting 08:00 leave only the
                        // 09:00 run. Kept runs that began before startDate were clipped to
                        // startDate, so they tie, and the stable OrderBy picks the first in child
                        // order.
                        if(ongoingERecords.Count > 1)
                        {
                            var ongoingRecord = ongoingERecords.OrderBy(p => p.RENVATECExecuteRecordStartTime).FirstOrDefault();
                            foreach (var ongoingERecord in ongoingERecords)
                            {
                                if(ongoingERecord != ongoingRecord)
                                {
                                    // A run that failed its date check is in ongoingERecords but
                                    // not in the session's list, so it is looked up first.
                                    if(kindRecord.RENVATECExecuteRecords.Contains(ongoingERecord))
                                    {
                                        kindRecord.RENVATECExecuteRecords.Remove(ongoingERecord);
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return loginRecords;
        }

        /// <summary>
        /// Reads the runs of one machine in the range. Only the first returned node is used, and
        /// only if it is an RENVATECMachine node.
        /// </summary>
        private List<RENVATECExecuteRecord> GetRENVATECExecuteRecords(string machineUID, DateTime startDate, DateTime endDate, bool isShowExceptions = false)
        {
            // Asks for the machine's execute-record history. With isShowExceptions, each exception
            // under a run also becomes an extra entry built by ExceptionToExecuteRecord, appended
            // after that run. An empty query gives an empty list.
            List<RENVATECExecuteRecord> executeRecords = new List<RENVATECExecuteRecord>();

            StructuredObjectCollection machineHistories = RENVATECGetMachineUsingReportData("RENVATECExecuteRecord", machineUID, startDate, endDate);
            if (machineHistories == null || machineHistories.Count == 0)
            {
                return executeRecords;
            }

            StructuredObject machineData = machineHistories[0];
            if (machineData.IObject.ClassDefinitionUID != "RENVATECMachine")
            {
                return executeRecords;
            }

            RENVATECMachine machine = new RENVATECMachine(machineData.IObject);

            // Every child of the machine node is read as a run, with no class check, and all runs
            // share the one RENVATECMachine instance.
            foreach (StructuredObject lobjRecord in machineData.Children)
            {
                RENVATECExecuteRecord executeRecord = new RENVATECExecuteRecord(lobjRecord.IObject);
                executeRecord.RENVATECMachine = machine;

                // The date check decides only whether the run is listed. Its children below are
                // read either way, so the program and exceptions are attached even to a run left
                // out, and with isShowExceptions its exceptions can still be appended.
                if (ValidateExecuteRecordDate(executeRecord, startDate, endDate))
                {
                    executeRecords.Add(executeRecord);
                }

                foreach (StructuredObject eObject in lobjRecord.Children)
                {
                    if (eObject.IObject.ClassDefinitionUID == "RENVATECProgram")
                    {
                        RENVATECProgram program = new RENVATECProgram(eObject.IObject);
                        executeRecord.RENVATECProgram = program;

                        // A run with no routine name of its own takes the program's name; a
                        // non-empty name is kept.
                        if(string.IsNullOrEmpty(executeRecord.RENVATECExecuteRecordRoutineName))
                        {
                            executeRecord.RENVATECExecuteRecordRoutineName = program.Name;
                        }
                    }
                    else if(eObject.IObject.ClassDefinitionUID == "RENVATECException")
                    {
                        RENVATECException exception = new RENVATECException(eObject.IObject);
                        // Exceptions here are attached without a date check, unlike in
                        // GetRENVATECLoginKindRecords.
                        executeRecord.RENVATECExceptions.Add(exception);
                        
                        if(isShowExceptions)
                        {
                            RENVATECExecuteRecord exceptionRecord = ExceptionToExecuteRecord(exception, executeRecord);
                            // A null result from ExceptionToExecuteRecord is skipped.
                            if(exceptionRecord != null)
                            {
                                executeRecords.Add(exceptionRecord);
                            }
                        }
                    }
                }
            }

            return executeRecords;
        }

        /// <summary>
        /// Returns false for null, for a start at or after endDate, and, when an end is set, for an
        /// end at or before startDate or an end not after the start. Otherwise it clips the record
        /// in place and returns true. With a range of 08:00 to 12:00, a run from 07:00 to 09:00
        /// becomes 08:00 to 09:00, a run from 11:00 to 13:00 becomes 11:00 to 12:00, and a run from
        /// 12:00 to 12:30 is rejected.
        /// </summary>
        private bool ValidateExecuteRecordDate(RENVATECExecuteRecord executeRecord, DateTime startDate, DateTime endDate)
        {
            // DateTime.MinValue marks an open end, so the two end-based tests apply only to closed
            // records; an open record is rejected only when it starts at or after endDate.
            if (executeRecord == null 
                || executeRecord.RENVATECExecuteRecordStartTime >= endDate
                || (executeRecord.RENVATECExecuteRecordEndTime != DateTime.MinValue && executeRecord.RENVATECExecuteRecordEndTime <= startDate)
                || (executeRecord.RENVATECExecuteRecordEndTime != DateTime.MinValue && executeRecord.RENVATECExecuteRecordStartTime >= executeRecord.RENVATECExecuteRecordEndTime))
            {
                return false; // exclude
            }

            if (executeRecord.RENVATECExecuteRecordStartTime < startDate)
            {
                executeRecord.RENVATECExecuteRecordStartTime = startDate;
            }

            // An open end (MinValue) is never greater than endDate, so it passes through this step
            // unchanged.
            if (executeRecord.RENVATECExecuteRecordEndTime > endDate)
            {
                executeRecord.RENVATECExecuteRecordEndTime = endDate;
            }

            if(executeRecord.RENVATECExecuteRecordEndTime == DateTime.MinValue)
            {
                // An open record is closed at the current UTC time, but never later than endDate.
                // If the range ends at 12:00 and now is 10:30, the end becomes 10:30; if now is
                // 13:00, it becomes 12:00. Because the record is mutated, a second call on the
                // same object sees it as closed.
                executeRecord.RENVATECExecuteRecordEndTime = DateTime.UtcNow > endDate ? endDate : DateTime.UtcNow;
            }

            return true;
        }

        /// <summary>
        /// Same filter-and-clip rule as ValidateExecuteRecordDate, applied to a session's start and
        /// end times.
        /// </summary>
        private bool ValidateLoginRecordDate(RENVATECLoginKindRecord loginRecord, DateTime startDate, DateTime endDate)
        {
            if (loginRecord == null
                || loginRecord.RENVATECLoginKindRecordStartTime >= endDate
                || (loginRecord.RENVATECLoginKindRecordEndTime != DateTime.MinValue && loginRecord.RENVATECLoginKindRecordEndTime <= startDate)
                || (loginRecord.RENVATECLoginKindRecordEndTime != DateTime.MinValue && loginRecord.RENVATECLoginKindRecordStartTime >= loginRecord.RENVATECLoginKindRecordEndTime))
            {
                return false; // exclude
            }

            if (loginRecord.RENVATECLoginKindRecordStartTime < startDate)
            {
                loginRecord.RENVATECLoginKindRecordStartTime = startDate;
            }

            if (loginRecord.RENVATECLoginKindRecordEndTime > endDate)
            {
                loginRecord.RENVATECLoginKindRecordEndTime = endDate;
            }

            // Closes an open session end; GetRENVATECLoginKindRecords reads the end time before
            // this call so it still knows the session was open.
            if (loginRecord.RENVATECLoginKindRecordEndTime == DateTime.MinValue)
            {
                loginRecord.RENVATECLoginKindRecordEndTime = DateTime.UtcNow > endDate ? endDate : DateTime.UtcNow;
            }

            return true;
        }

        /// <summary>
        /// Same filter-and-clip rule, applied to an exception's start and end times.
        /// </summary>
        private bool ValidateExceptionDate(RENVATECException exception, DateTime startDate, DateTime endDate)
        {
            if (exception == null
                || exception.RENVATECExceptionStartTime >= endDate
                || (exception.RENVATECExceptionEndTime != DateTime.MinValue && exception.RENVATECExceptionEndTime <= startDate)
                || (exception.RENVATECExceptionEndTime != DateTime.MinValue && exception.RENVATECExceptionStartTime >= exception.RENVATECExceptionEndTime))
            {
                return false; // exclude
            }

            if (exception.RENVATECExceptionStartTime < startDate)
            {
                exception.RENVATECExceptionStartTime = startDate;
            }

            if (exception.RENVATECExceptionEndTime > endDate)
            {
                exception.RENVATECExceptionEndTime = endDate;
            }

            if (exception.RENVATECExceptionEndTime == DateTime.MinValue)
            {
                exception.RENVATECExceptionEndTime = DateTime.UtcNow > endDate ? endDate : DateTime.UtcNow;
            }

            return true;
        }

        /// <summary>
        /// Same filter-and-clip rule, applied to an idle period inside a run.
        /// </summary>
        private bool ValidateExecuteIdleDate(RENVATECExecuteIdleRecord executeIdle, DateTime startDate, DateTime endDate)
        {
            if (executeIdle == null
                || executeIdle.RENVATECExecuteIdleStartTime >= endDate
                || (executeIdle.RENVATECExecuteIdleEndTime != DateTime.MinValue && executeIdle.RENVATECExecuteIdleEndTime <= startDate)
                || (executeIdle.RENVATECExecuteIdleEndTime != DateTime.MinValue && executeIdle.RENVATECExecuteIdleStartTime >= executeIdle.RENVATECExecuteIdleEndTime))
            {
                return false; // exclude
            }

            if (executeIdle.RENVATECExecuteIdleStartTime < startDate)
            {
                executeIdle.RENVATECExecuteIdleStartTime = startDate;
            }

            if (executeIdle.RENVATECExecuteIdleEndTime > endDate)
            {
                executeIdle.RENVATECExecuteIdleEndTime = endDate;
            }

            if (executeIdle.RENVATECExecuteIdleEndTime == DateTime.MinValue)
            {
                executeIdle.RENVATECExecuteIdleEndTime = DateTime.UtcNow > endDate ? endDate : DateTime.UtcNow;
            }

            return true;
        }

        /// <summary>
        /// Same filter-and-clip rule, applied to a using period.
        /// </summary>
        private bool ValidateUsingRecordDate(RENVATECUsingRecord usingRecord, DateTime startDate, DateTime endDate)
        {
            if (usingRecord == null
                || usingRecord.RENVATECUsingStartTime >= endDate
                || (usingRecord.RENVATECUsingEndTime != DateTime.MinValue && usingRecord.RENVATECUsingEndTime <= startDate)
                || (usingRecord.RENVATECUsingEndTime != DateTime.MinValue && usingRecord.RENVATECUsingStartTime >= usingRecord.RENVATECUsingEndTime))
            {
                return false; // exclude
            }

            if (usingRecord.RENVATECUsingStartTime < startDate)
            {
                usingRecord.RENVATECUsingStartTime = startDate;
            }

            if (usingRecord.RENVATECUsingEndTime > endDate)
            {
                usingRecord.RENVATECUsingEndTime = endDate;
            }

            if (usingRecord.RENVATECUsingEndTime == DateTime.MinValue)
            {
                usingRecord.RENVATECUsingEndTime = DateTime.UtcNow > endDate ? endDate : DateTime.UtcNow;
            }

            return true;
        }

        /// <summary>
        /// Same filter-and-clip rule, applied to an in-service period.
        /// </summary>
        private bool ValidateInServiceDate(RENVATECInService service, DateTime startDate, DateTime endDate)
        {
            if (service == null
                || service.RENVATECInServiceStartTime >= endDate
                || (service.RENVATECInServiceEndTime != DateTime.MinValue && service.RENVATECInServiceEndTime <= startDate)
                || (service.RENVATECInServiceEndTime != DateTime.MinValue && service.RENVATECInServiceStartTime >= service.RENVATECInServiceEndTime))
            {
                return false; // exclude
            }

            if (service.RENVATECInServiceStartTime < startDate)
            {
                service.RENVATECInServiceStartTime = startDate;
            }

            if (service.RENVATECInServiceEndTime > endDate)
            {
                service.RENVATECInServiceEndTime = endDate;
            }

            if (service.RENVATECInServiceEndTime == DateTime.MinValue)
            {
                service.RENVATECInServiceEndTime = DateTime.UtcNow > endDate ? endDate : DateTime.UtcNow;
            }

            return true;
        }
        #endregion

        #region Get RENVATECReport Records

        /// <summary>
        /// Fetches report records for the given machines in the range, asks the query to sort by
        /// CreationDate with "DES", and keeps the query's order.
        /// </summary>
        private List<RENVATECReport> GetRENVATECReports(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate)
        {
            List<RENVATECReport> reports = new List<RENVATECReport>();

            StructuredObjectCollection records = RENVATECWebGetReportData(machines, startDate, endDate
                , "CreationDate", "DES");

            if (records == null)
            {
                return reports;
            }

            foreach (StructuredObject data in records)
            {
                RENVATECReport report = new RENVATECReport(data.IObject);
                // Only reports whose file name has an extension are kept. Path.GetExtension gives
                // an empty string when there is none, so "run42.xml" is kept, while "run42" and a
                // null or empty name are dropped.
                if(!string.IsNullOrEmpty(report.RENVATECReportReportFile)
                    && !string.IsNullOrEmpty(Path.GetExtension(report.RENVATECReportReportFile)))
                {
                    reports.Add(report);
                }
            }

            return reports;
        }

        /// <summary>
        /// Same file-name filter as GetRENVATECReports, but the set comes from a count-limited
        /// query. queryCount is passed through as a string, with no machine UID and false as the
        /// last argument.
        /// </summary>
        private List<RENVATECReport> GetRENVATECReportsByCount(string queryCount)
        {
            List<RENVATECReport> reports = new List<RENVATECReport>();

            StructuredObjectCollection records = RENVATECWebGetReportDataCount(queryCount
                , "CreationDate", "DES", null, false);

            if (records == null)
            {
                return reports;
            }

            foreach (StructuredObject data in records)
            {
                RENVATECReport report = new RENVATECReport(data.IObject);
                if (!string.IsNullOrEmpty(report.RENVATECReportReportFile)
                    && !string.IsNullOrEmpty(Path.GetExtension(report.RENVATECReportReportFile)))
                {
                    reports.Add(report);
                }
            }

            return reports;
        }

        /// <summary>
        /// Reads an XML summary of reports per time unit and returns one entry per Report element.
        /// Name is the element's DateTimeUnit attribute, Data counts files within tolerance and
        /// Data2 counts files out of tolerance. Returns null, not an empty list, when the document,
        /// its root, or a first child named Reports is missing.
        /// </summary>
        private List<RENVATECReportData> GetRENVATECReportsByFilter(DateTime startDate, DateTime endDate, string dateFilter)
        {
            XmlDocument document = RENVATECWebGetReportDataPerDay(startDate, endDate, dateFilter);

            if (document == null || document.DocumentElement == null)
            {
                return null;
            }

            XmlNode reportsNode = null;

            XmlNodeList nodeCollection = document.DocumentElement.ChildNodes;
            // Only the root's first child is examined, so a Reports element in any later position
            // is not found.
            if (nodeCollection.Count > 0)
            {
                reportsNode = nodeCollection[0];
            }

            if (reportsNode == null || reportsNode.Name != "Reports")
            {
                return null;
            }

            List<RENVATECReportData> reportDatas = new List<RENVATECReportData>();

            foreach (XmlNode reportUnit in reportsNode.ChildNodes)
            {
                // Elements with other names are skipped. A Report element is expected to carry
                // DateTimeUnit, because the attribute indexer returns null for a missing attribute
                // and reading Value from null throws.
                if (reportUnit.Name != "Report" || reportUnit.Attributes == null)
                {
                    continue;
                }

                string timeUnit = reportUnit.Attributes["DateTimeUnit"].Value;

                int countSuccess = 0;
                int countFail = 0;

                foreach (XmlNode file in reportUnit.ChildNodes)
                {
                    if (file.Name != "File" || file.Attributes == null)
                    {
                        continue;
                    }

                    // A blank RENVATECReport is created only to reach its IsOutofTolerance check,
                    // which judges each file by its Name attribute.
                    RENVATECReport report = new RENVATECReport();

                    if(report.IsOutofTolerance(file.Attributes["Name"].Value))
                    {
                        countFail++;
                    }
                    else
                    {
                        countSuccess++;
                    }
                }


                // A Report element with no File children still produces an entry with 0 and 0.
                RENVATECReportData reportData = new RENVATECReportData
                {
                    Name = timeUnit,
                    Data = countSuccess,
                    Data2 = countFail
                };

                reportDatas.Add(reportData);
            }

            // Entries are sorted by the DateTimeUnit text. This is a string order, which matches
            // time order only when the text is written so that it sorts that way.
            return reportDatas.OrderBy(p => p.Name).ToList();
        }
        
        /// <summary>
        /// Runs the count-limited query for one machine, with true as the last argument. It keeps
        /// only RENVATECCalibrationRecord nodes and flattens the files under each into one list
        /// through GetRENVATECFiles with RENVATECFileType.None, keeping the query's order.
        /// </summary>
        private List<RENVATECFile> GetCalibrationResultsByCount(string machineUid, string queryCount)
        {
            List<RENVATECFile> files = new List<RENVATECFile>();

            StructuredObjectCollection records = RENVATECWebGetReportDataCount(queryCount
                , "CreationDate", "DES", machineUid, true);

            if (records == null)
            {
                return files;
            }

            foreach (StructuredObject data in records)
            {
                if(data.IObject.ClassDefinitionUID == "RENVATECCalibrationRecord")
                {
                    List<RENVATECFile> childFiles = GetRENVATECFiles(data.IObject, RENVATECFileType.None);
                    files.AddRange(childFiles);
                }
            }

            return files;
        }

        /// <summary>
        /// Reads calibration results for one machine in the range and keeps only RENVATECFile
        /// nodes.
        /// </summary>
        private List<RENVATECFile> GetCalibrationResults(string machineUid, DateTime startDate, DateTime endDate)
        {
            List<RENVATECFile> files = new List<RENVATECFile>();

            StructuredObjectCollection records = RENVATECGetCalibrationResult(machineUid, startDate, endDate
                , "CreationDate", "DES");

            if (records == null)
            {
                return files;
            }

            foreach (StructuredObject data in records)
            {
                if (data.IObject.ClassDefinitionUID == "RENVATECFile")
                {
                    RENVATECFile file = new RENVATECFile(data.IObject);

                    files.Add(file);
                }
            }

            // The query already asks for CreationDate with "DES", but the list is sorted newest
            // first again here, so the result does not depend on the query's order.
            return files.OrderByDescending(p => p.CreationDate).ToList();
        }
        #endregion

        #region Get Machines' Report & Status Data for Factories
        /// <summary>
        /// Builds the factory list from machine-state counts, then attaches report data from a
        /// second query, matched by UID. The state list decides which factories appear: if it is
        /// null, the result is null and the report query is never made. A factory found only in the
        /// report data is dropped, and one with no report match keeps its RENVATECReportDatas
        /// unchanged.
        /// </summary>
        private List<RENVATECFactory> GetFactoriesWithReportDataAndMachineStatus(DateTime startDate, DateTime endDate, string dateFilter)
        {
            List<RENVATECFactory> factoriesWithStatus
                = GetFactoriesWithMachineStatusData();

            if (factoriesWithStatus == null)
            {
                return null;
            }

            List<RENVATECFactory> factoriesWithReport
                = GetFactoriesWithReportData(startDate, endDate, dateFilter);

            // A null report result leaves the status counts as they are instead of failing the
            // whole call.
            if (factoriesWithReport != null)
            {
                factoriesWithStatus.ForEach(p =>
                {
                    RENVATECFactory factoryWithReport
                        = factoriesWithReport.FirstOrDefault(r => r.UID == p.UID);

                    if (factoryWithReport != null)
                    {
                        // The first report factory with the same UID wins, and its entries are
                        // re-sorted by their time-unit text as strings.
                        p.RENVATECReportDatas = factoryWithReport.RENVATECReportDatas.OrderBy(w => w.Name).ToList();
                    }
                });
            }

            return factoriesWithStatus;
        }

        /// <summary>
        /// Reads a Reports / ReportUnit / Factory / Report XML tree and returns one RENVATECFactory
        /// per distinct Name and UID pair, each holding one RENVATECReportData per Factory element
        /// found under a ReportUnit. Returns null when the document or a first child named Reports
        /// is missing. Here the per-file elements are named Report, where
        /// GetRENVATECReportsByFilter uses File.
        /// </summary>
        private List<RENVATECFactory> GetFactoriesWithReportData(DateTime startDate, DateTime endDate, string dateFilter)
        {
            XmlDocument document = RENVATECWebGetFactoriesReportDataPerDay(startDate, endDate, dateFilter);

            if (document == null || document.DocumentElement == null)
            {
                return null;
            }

            XmlNode reportsNode = null;

            XmlNodeList nodeCollection = document.DocumentElement.ChildNodes;
            if (nodeCollection.Count > 0)
            {
                reportsNode = nodeCollection[0];
            }

            if (reportsNode == null || reportsNode.Name != "Reports")
            {
                return null;
            }

            List<RENVATECFactory> factories
                = new List<RENVATECFactory>();

            foreach (XmlNode reportUnit in reportsNode.ChildNodes)
            {
                // Only ReportUnit elements count, and each must carry DateTimeUnit, since the
                // indexer gives null for a missing attribute.
                if (reportUnit == null || reportUnit.Name != "ReportUnit" || reportUnit.Attributes == null)
                {
                    continue;
                }

                string timeUnit = reportUnit.Attributes["DateTimeUnit"].Value;

                foreach (XmlNode factoryNode in reportUnit.ChildNodes)
                {
                    if (factoryNode == null || factoryNode.Name != "Factory" || factoryNode.Attributes == null)
                    {
                        continue;
                    }

                    string name = factoryNode.Attributes["Name"].Value;
                    string uid = factoryNode.Attributes["UID"].Value;
                    // A factory is matched on both Name and UID, so one UID under two names
                    // becomes two factories. GetFactoriesWithReportDataAndMachineStatus then
                    // matches on UID alone and takes the first of them.
                    RENVATECFactory factory = factories.FirstOrDefault(p => p.Name == name && p.UID == uid);

                    if (factory == null)
                    {
                        factory = new RENVATECFactory(uid) { Name = name };
                        factories.Add(factory);
                    }

                    // Counts restart for each Factory element, so a factory listed twice under one
                    // ReportUnit gets two entries for that unit, not one merged entry.
                    int countSuccess = 0;
                    int countFail = 0;

                    foreach (XmlNode file in factoryNode.ChildNodes)
                    {
                        if (file == null || file.Name != "Report" || file.Attributes == null)
                        {
                            continue;
                        }

                        RENVATECReport report = new RENVATECReport();

                        // Same tolerance test as in GetRENVATECReportsByFilter, applied to each
                        // Report element's Name attribute.
                        if (report.IsOutofTolerance(file.Attributes["Name"].Value))
                        {
                            countFail++;
                        }
                        else
                        {
                            countSuccess++;
                        }
                    }


                    RENVATECReportData reportData = new RENVATECReportData
                    {
                        Name = timeUnit,
                        Data = countSuccess,
                        Data2 = countFail
                    };

                    factory.RENVATECReportDatas.Add(reportData);
                }
            }

            return factories;
        }

        /// <summary>
        /// Counts each factory's machines by the state in their RENVATECLinkedIn records. Returns null
        /// when the query gives nothing.
        /// </summary>
        private List<RENVATECFactory> GetFactoriesWithMachineStatusData()
        {
            StructuredObjectCollection histories = RENVATECGetMachineStatusDataForFactories();
            if (histories == null || histories.Count == 0)
            {
                return null;
            }

            List<RENVATECFactory> factories = new List<RENVATECFactory>();

            foreach (StructuredObject data in histories)
            {
                // Only top-level nodes whose class id equals the name GetClassName gives for a
                // RENVATECFactory are read; other nodes are skipped and are not counted.
                if (data.IObject.ClassDefinitionUID != GetClassName(new RENVATECFactory()))
                {
                    continue;
                }

                RENVATECFactory factory = new RENVATECFactory(data.IObject);
                factories.Add(factory);

                foreach (StructuredObject ms in data.Children)
                {
                    if (ms.IObject.ClassDefinitionUID != "RENVATECMachine")
                    {
                        continue;
                    }

                    // Each RENVATECLinkedIn child of a machine adds to one counter, chosen by its
                    // RENVATECLinkedInMPState.
                    foreach (StructuredObject tHistory in ms.Children)
                    {
                        if (tHistory.IObject.ClassDefinitionUID == "RENVATECLinkedIn")
                        {
                            RENVATECLinkedIn linkedIn = new RENVATECLinkedIn(tHistory.IObject);
                            RENVATECMachineStates state = linkedIn.RENVATECLinkedInMPState;

                            // States other than Idle, Execute and Error add nothing here, so those
                            // machines end up in the powered-down remainder computed below.
                            switch (state)
                            {
                                case RENVATECMachineStates.Idle:
                                    factory.MachineIdleCount++;
                                    break;

                                case RENVATECMachineStates.Execute:
                                    factory.MachineBusyCount++;
                                    break;

                                case RENVATECMachineStates.Error:
                                    factory.MachineExceptionCount++;
                                    break;
                            }
                        }
                    }
                }

                // Powered-down is found as the remainder: all children minus idle, busy and error.
                // For example, 10 children with 3 idle, 2 busy and 1 error give 4. Every child
                // counts toward the total, including nodes that are not machines. A machine with
                // more than one RENVATECLinkedIn is counted once per link, so the result can go
                // negative.
                factory.MachinePowereddownCount = data.Children.Count 
                    - factory.MachineIdleCount
                    - factory.MachineBusyCount
                    - factory.MachineExceptionCount;
            }

            return factories;
        }
        #endregion

        #region Create Performance Data for Factories
        /// <summary>
        /// Builds one performance entry per factory node in the utilization query. Each machine
        /// child is given its RENVATECUtilization children, and
        /// CreateDevicePerformanceDataForFactory averages the machines' rates. Factories with no
        /// machine children, or whose two values both count as zero, are left out.
        /// </summary>
        private IList<RENVATECReportData> CreateDevicePerformanceDataForFactories(DateTime startDate, DateTime endDate)
        {
            IList<RENVATECReportData> datas = new List<RENVATECReportData>();

            TimeSpan timeSpan = endDate - startDate;
            double queryDays = timeSpan.TotalDays;
            // A zero-length range gives an empty list before any query is made, when IsZero treats
            // the day count as zero.
            if(IsZero(queryDays))
            {
                return datas;
            }

            StructuredObjectCollection histories = RENVATECGetMachinesUtilizationForFactories(startDate, endDate);
            if (histories == null || histories.Count == 0)
            {
                return datas;
            }

            foreach (StructuredObject data in histories)
            {
                if (data.IObject.ClassDefinitionUID != GetClassName(new RENVATECFactory()))
                {
                    continue;
                }

                // The entry is named after the factory object's Name.
                string factoryName = data.IObject.Name;

                List<RENVATECMachine> machines = new List<RENVATECMachine>();

                foreach (StructuredObject ms in data.Children)
                {
                    if (ms.IObject.ClassDefinitionUID != "RENVATECMachine")
                    {
                        continue;
                    }

                    RENVATECMachine machine = new RENVATECMachine(ms.IObject);

                    machine.RENVATECUtilizations = GetRENVATECUtilizations(ms);
                    machine.RENVATECMachineStandardTime = machine.RENVATECMachineStandardTime;
                    machines.Add(machine);
                }

                RENVATECReportData reportData = CreateDevicePerformanceDataForFactory(factoryName, machines, startDate, endDate);

                if (reportData != null)
                {
                    // A factory is dropped only when both values count as zero under IsZero; one
                    // non-zero value keeps it.
                    if (!IsZero(reportData.Data) || !IsZero(reportData.Data2))
                    {
                        datas.Add(reportData);
                    }
                }
            }

            return datas;
        }

        /// <summary>
        /// Averages machine rates over one factory's machines. For each machine it sums
        /// TotalLoginTime and TotalExecutionTime over the machine's utilizations, gets the
        /// machine's valid queried seconds for the range with "stdHours", and lets
        /// CreateReportDataForMachineRate turn these into a Data and Data2 pair. Returns null for
        /// an empty name or an empty machine list.
        /// </summary>
        private RENVATECReportData CreateDevicePerformanceDataForFactory(string factoryName, List<RENVATECMachine> machines, DateTime startDate, DateTime endDate)
        {
            if (string.IsNullOrEmpty(factoryName) || machines == null || machines.Count == 0)
            {
                return null;
            }

            var datas = new List<RENVATECReportData>();
            
            foreach (var machine in machines)
            {
                double loginTime = 0;
                double executeTime = 0;
                foreach (var loginHis in machine.RENVATECUtilizations)
                {
                    loginTime += loginHis.TotalLoginTime;
                    executeTime += loginHis.TotalExecutionTime;
                }

                double operatingSecs = GetMachineValidQueriedSeconds(machine, startDate, endDate, "stdHours");

                var item = CreateReportDataForMachineRate(machine, loginTime, executeTime, operatingSecs);
                datas.Add(item);
            }
            
            double formerPerformance = 0;
            double formerAvailablity = 0;
            foreach (var data in datas)
            {
                formerPerformance += data.Data;
                formerAvailablity += data.Data2;
            }

            // Each value is the plain mean over machines, rounded to two places, so every machine
            // weighs the same whatever its hours: machines at 80 and 61 give 70.5. Math.Round with
            // no mode rounds a midpoint to the even neighbour.
            return new RENVATECReportData
            {
                Name = factoryName,
                Data = Math.Round(formerPerformance / machines.Count, 2),
                Data2 = Math.Round(formerAvailablity / machines.Count, 2)
            };
        }
        #endregion

        #region Create Performance Data for Factories

        /// <summary>
        /// Reads user nodes, not factory nodes. Each RENVATECUser node becomes its own one-user
        /// list and its own entry, named by the user's Name, with utilizations taken from the
        /// node's children. Entries whose two values both count as zero are left out.
        /// </summary>
        private IList<RENVATECReportData> CreateOperatorPerformanceDataForFactories(DateTime startDate, DateTime endDate)
        {
            IList<RENVATECReportData> datas = new List<RENVATECReportData>();

            StructuredObjectCollection histories = RENVATECGetUsersUtilizationForFactories(startDate, endDate);
            if (histories == null || histories.Count == 0)
            {
                return datas;
            }

            foreach (StructuredObject data in histories)
            {
                if (data.IObject.ClassDefinitionUID != GetClassName(new RENVATECUser()))
                {
                    continue;
                }

                RENVATECUser user = GetUserByObject(data.IObject);
                // A single-user list, so CreateOperatorPerformanceDataForFactory totals over just
                // this user.
                List<RENVATECUser> users = new List<RENVATECUser>();

                user.RENVATECUserUtilizations = GetRENVATECUserUtilizations(data);

                users.Add(user);

                RENVATECReportData reportData = CreateOperatorPerformanceDataForFactory(user.Name, users);

                if (reportData != null)
                {
                    if (!IsZero(reportData.Data) || !IsZero(reportData.Data2))
                    {
                        datas.Add(reportData);
                    }
                }
            }

            return datas;
        }

        /// <summary>
        /// Sums each user's TotalUserLoginTime and TotalUserExecuteTime over their utilizations and
        /// lets CreateReportDataForUserRate convert them with "Hours". Unlike the device version,
        /// user values are summed, not averaged or rounded. With the single user passed in by
        /// CreateOperatorPerformanceDataForFactories, the result equals that user's rate. Returns
        /// null for an empty name or an empty user list.
        /// </summary>
        private RENVATECReportData CreateOperatorPerformanceDataForFactory(string factoryName, List<RENVATECUser> users)
        {
            if (string.IsNullOrEmpty(factoryName) || users == null || users.Count == 0)
            {
                return null;
            }

            var datas = new List<RENVATECReportData>();
            
            foreach (var user in users)
            {
                double loginTime = 0;
                double executeTime = 0;
                foreach (var loginHis in user.RENVATECUserUtilizations)
                {
                    loginTime += loginHis.TotalUserLoginTime;
                    executeTime += loginHis.TotalUserExecuteTime;
                }

                var item = CreateReportDataForUserRate(user, loginTime, executeTime, "Hours");
                datas.Add(item);
            }
            
            double formerPerformance = 0;
            double formerAvailablity = 0;
            foreach (var data in datas)
            {
                formerPerformance += data.Data;
                formerAvailablity += data.Data2;
            }
            return new RENVATECReportData
            {
                Name = factoryName,
                Data = formerPerformance,
                Data2 = formerAvailablity
            };
        }
        #endregion

        #region Get RENVATECMachine's RENVATECUtilization
        /// <summary>
        /// Refreshes utilizations on the caller's machines in place. Each node from the query is
        /// read as a machine and matched by UID. A match gets a new list built from the node's
        /// RENVATECUtilization children and then CopyProperties with the freshly read machine.
        /// Machines with no node, and nodes with no matching machine, are left alone, and an empty
        /// query changes nothing.
        /// </summary>
        private void SetRENVATECUtilizations(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate)
        {
            StructuredObjectCollection histories = RENVATECGetMachinesUtilization(machines, startDate, endDate);

            if (histories == null || histories.Count == 0)
            {
                return;
            }

            foreach (StructuredObject data in histories)
            {
                RENVATECMachine machine = new RENVATECMachine(data.IObject);
                RENVATECMachine item = machines.FirstOrDefault(p => p.UID == machine.UID);

                if(item != null)
                {
                    // The old list object is emptied before the property points at a new list, so
                    // any other reference to the old list also sees it empty.
                    item.RENVATECUtilizations.Clear();                    
                    item.RENVATECUtilizations = GetRENVATECUtilizations(data);
                    item.CopyProperties(machine);
                }
            }
        }

        /// <summary>
        /// Does the same refresh as SetRENVATECUtilizations, and also replaces each matched
        /// machine's login sessions with those GetRENVATECLoginKindRecords reads from the same
        /// node. Those sessions are already clipped to the range, and each keeps at most one run
        /// that was still open.
        /// </summary>
        private void SetUtilizationsAndInprogressRecords(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate)
        {
            StructuredObjectCollection histories = RENVATECGetMachinesUtilization(machines, startDate, endDate);

            if (histories == null || histories.Count == 0)
            {
                return;
            }

            foreach (StructuredObject data in histories)
            {
                RENVATECMachine machine = new RENVATECMachine(data.IObject);
                RENVATECMachine item = machines.FirstOrDefault(p => p.UID == machine.UID);

                if(item != null)
                {
                    item.RENVATECUtilizations.Clear();                    
                    item.RENVATECUtilizations = GetRENVATECUtilizations(data);

                    // AddRange runs only when the collection really is a List of
                    // RENVATECLoginKindRecord; any other collection type stays cleared and empty.
                    item.RENVATECLoginKindRecords.Clear();
                    (item.RENVATECLoginKindRecords as List<RENVATECLoginKindRecord>)?.AddRange(GetRENVATECLoginKindRecords(data, startDate, endDate));

                    item.CopyProperties(machine);
                }
            }
        }

        /// <summary>
        /// Returns the node's direct children whose class id is RENVATECUtilization, in child
        /// order; a null node or null Children gives an empty list.
        /// </summary>
        private List<RENVATECUtilization> GetRENVATECUtilizations(StructuredObject lobjRecordLevel1)
        {
            List<RENVATECUtilization> utilizations = new List<RENVATECUtilization>();

            if (lobjRecordLevel1 == null || lobjRecordLevel1.Children == null)
            {
                return utilizations;
            }

            foreach (StructuredObject lobjRecord in lobjRecordLevel1.Children)
            {
                if (lobjRecord.IObject.ClassDefinitionUID == "RENVATECUtilization")
                {
                    RENVATECUtilization utilization = new RENVATECUtilization(lobjRecord.IObject);
                    utilizations.Add(utilization);
                }
            }

            return utilizations;
        }

        /// <summary>
        /// Builds a utilization from the machine's login sessions instead of stored utilization
        /// records: the total session seconds, plus run and using totals from
        /// GetExecuteRecordTotalTime and GetUsingRecordTotalTime. When the sessions came from
        /// GetRENVATECLoginKindRecords, each one is already clipped and closed, so each span lies
        /// within the queried range.
        /// </summary>
        private RENVATECUtilization CreateUtilizationByLoginRecords(RENVATECMachine machine)
        {
            //create machine utilization.
            double loginTime = 0;
            double executeTime = 0;
            double usingTime = 0;
            foreach (var loginHis in machine.RENVATECLoginKindRecords)
            {
                TimeSpan timeSpan = loginHis.RENVATECLoginKindRecordEndTime - loginHis.RENVATECLoginKindRecordStartTime;

                double secs = timeSpan.TotalSeconds;
                // Only positive spans count. A session from 08:00 to 10:30 adds 9000 seconds,
                // while a zero or reversed span adds nothing, and so does a pair of unset times,
                // both MinValue.
                if (secs > 0)
                {
                    loginTime += secs;
                }

                executeTime += GetExecuteRecordTotalTime(loginHis.RENVATECExecuteRecords);
                usingTime += GetUsingRecordTotalTime(loginHis.RENVATECUsingRecords);
            }

            var utilization = new RENVATECUtilization();
            utilization.TotalLoginTime = loginTime;
            utilization.TotalExecutionTime = executeTime;
            utilization.TotalUsingTime = usingTime;
            return utilization;
        }
        #endregion
    }
}
