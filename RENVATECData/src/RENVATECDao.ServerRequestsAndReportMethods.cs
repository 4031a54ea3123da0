using SPF;
using SPF.Client;
using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Web.Services.Protocols;
using System.Xml;

namespace RENVATEC.Data
{
    /// <summary>
    /// Use em as a DAO layer to handle all RENVATEC transactions with SPF server.
    /// </summary>
    public partial class RENVATECDao
    {
        #region Server requests
        /// <summary>
        /// Logs the exception and throws it on unchanged, with its own stack trace.
        /// </summary>
        private void ThrowException(Exception exception)
        {
            logger.LogError(exception.Message, exception);
            ExceptionDispatchInfo.Capture(exception).Throw();
        }

        /// <summary>
        /// Throws the first failure (Reply/FailedItems) or exception (Reply/Exception) of an
        /// executed request; a request without either passes.
        /// </summary>
        private void ThrowServerReqException(ServerRequest request)
        {
            if (request.HasFailures())
            {
                throw request.GetFailureException();
            }
            if (request.HasExceptions())
            {
                throw (Exception)request.GetExceptions()[0];
            }
        }

        private void ServerRequestExecute(ServerRequest request)
        {
            request.Execute();
            ThrowServerReqException(request);
        }

        /// <summary>
        /// The objects of the reply's Container, in the structure the server gave them.
        /// </summary>
        private StructuredObjectCollection ServerRequestToList(ServerRequest request)
        {
            return ServerRequestToDictionary(request).GetStructure();
        }

        /// <summary>
        /// The objects of the reply's Container.
        /// </summary>
        private IObjectDictionary ServerRequestToDictionary(ServerRequest request)
        {
            ServerRequestExecute(request);
            return request.GetItems();
        }

        /// <summary>
        /// The reply document itself; its root is Reply, with the data as its first child.
        /// </summary>
        private XmlDocument ServerRequestToXml(ServerRequest request)
        {
            ServerRequestExecute(request);
            return request.Response;
        }

        /// <summary>
        /// Sends a request built outside a session (no login yet) to the connection's server and
        /// returns the reply document. A SOAP fault or a Reply/Exception is thrown as the
        /// server's exception.
        /// </summary>
        private XmlDocument SubmitSPFRequest(SPFConnection connection, XmlDocument queryDoc, int timeout)
        {
            XmlNode reply;
            try
            {
                var service = new SPFWebService(connection.ServerURL, timeout, connection.Servers.SelectedServer.Credentials);
                reply = service.ProcessRequest(queryDoc.DocumentElement);
            }
            catch (SoapException soapException)
            {
                throw SPFServerException.Create(new SoapExceptionHelper(soapException));
            }

            var replyDoc = new XmlDocument();
            replyDoc.AppendChild(replyDoc.ImportNode(reply, true));
            XmlNode exceptionNode = replyDoc.SelectSingleNode("/Reply/Exception");
            if (exceptionNode != null)
            {
                throw LoadException.CreateException(exceptionNode);
            }
            return replyDoc;
        }

        /// <summary>
        /// A connection to the server at serverHost (host[:port]) and its site, over http, with
        /// the debug settings given in InitConfiguration. Null when no host is given.
        /// </summary>
        private SPFConnection CreateSPFConnection(string serverHost, string siteName, RENVATECClient renvatecClient)
        {
            if (string.IsNullOrEmpty(serverHost))
            {
                return null;
            }

            var connection = new SPFConnection();
            connection.Servers.SelectedIndex = connection.Servers.Add(serverHost, serverHost, siteName);
            connection.CalledFrom = renvatecClient.ToString();
            connection.DebugLevel = _intSPFDebugLevel;
            if (!string.IsNullOrEmpty(_strSPFDebugLogDirectory))
            {
                connection.DebugLogDirectory = _strSPFDebugLogDirectory;
            }
            return connection;
        }

        /// <summary>
        /// The date in the server's text form, for example 2007/09/24-21:58:00:500.
        /// </summary>
        private string DateTimeToSPFString(DateTime dateTime)
        {
            return SPFDate.CreateServer(dateTime).ToServerString();
        }
        #endregion

        #region Machines and records
        /// <summary>
        /// Ends the login record this instance saved last, at the current UTC time.
        /// </summary>
        private void EndLoginRecord()
        {
            if (_loginRecord == null)
            {
                return;
            }
            _loginRecord.RENVATECLoginKindRecordEndTime = DateTime.UtcNow;
            Update(_loginRecord);
            _loginRecord = null;
        }

        /// <summary>
        /// Reads again the login, and with it the state, of each machine of the factory that lies
        /// in the tree of factoryUid. A machine whose login has ended is marked
        /// FromLinkedInToPowerDown.
        /// </summary>
        private void SetFactoryMachineStatus(RENVATECFactory factory, string factoryUid)
        {
            if (factory == null || factory.RENVATECMachines == null)
            {
                return;
            }

            var machineUids = GetAllMachinesInFactoryTree(factoryUid).Select(p => p.UID).ToList();
            foreach (var machine in factory.RENVATECMachines.Where(p => machineUids.Contains(p.UID)))
            {
                bool wasLinkedIn = machine.RENVATECLinkedIns != null && machine.RENVATECLinkedIns.Count > 0;
                SetMachineLinkedIn(machine);
                machine.FromLinkedInToPowerDown = wasLinkedIn && machine.RENVATECLinkedIns.Count == 0;
            }
        }

        /// <summary>
        /// The machine of that name in the factory's tree, bound to the current factory; with
        /// isLoadPrograms also its programs and batch programs, read from the server: a machine
        /// object the session made anew when it linked a program is marked as expanded with that
        /// link alone. Null when there is none.
        /// </summary>
        private RENVATECMachine GetMachineDataByName(string machineName, string factoryName, bool isLoadPrograms)
        {
            IObject objFactory = GetObjectByModelName(factoryName, new RENVATECFactory());
            if (objFactory == null || string.IsNullOrEmpty(machineName))
            {
                return null;
            }

            IObjectEnumerator enumerator = GetAllMachinesInFactory(objFactory.UID).GetEnumerator();
            while (enumerator.MoveNext())
            {
                IObject objMachine = enumerator.Value;
                if (objMachine == null || objMachine.ClassDefinitionUID != "RENVATECMachine" || objMachine.Name != machineName)
                {
                    continue;
                }

                RENVATECMachine machine = CreateRENVATECMachine(objMachine, _currentRENVATECFactory);
                if (isLoadPrograms)
                {
                    machine.RENVATECMachineProgramRels = GetMachineProgramRels(objMachine, machine, ExpandRelationSource.Server) ?? new List<RENVATECMachineProgramRel>();
                    machine.RENVATECBatchPrograms = GetMachineBatchPrograms(objMachine, machine, ExpandRelationSource.Server) ?? new List<RENVATECBatchProgram>();
                }
                return machine;
            }
            return null;
        }

        /// <summary>
        /// The runs of the program on the machine in the range (an open end is now), each with its
        /// reports.
        /// </summary>
        private List<RENVATECExecuteRecord> GetProgramExecuteRecord(RENVATECProgram program, RENVATECMachine machine, DateTime? startDate, DateTime? endDate)
        {
            List<RENVATECExecuteRecord> records = GetRENVATECExecuteRecords(machine.UID, startDate ?? DateTime.MinValue, endDate ?? DateTime.UtcNow)
                .Where(p => p.RENVATECProgram != null && p.RENVATECProgram.UID == program.UID).ToList();
            foreach (var record in records)
            {
                record.RENVATECProgram = program;
                var objReports = GetRelationshipEnd2s("RENVATECExecuteReport", GetObjectByModelUID(record), "RENVATECReport");
                record.RENVATECReports = objReports == null ? new List<RENVATECReport>()
                    : objReports.Select(p => new RENVATECReport(p) { RENVATECExecuteRecord = record }).ToList();
            }
            return records;
        }

        /// <summary>
        /// The runs of the program on the machine that have a report of that serial number.
        /// </summary>
        private List<RENVATECExecuteRecord> GetProgramExecuteRecord(RENVATECProgram program, RENVATECMachine machine, string serialNo)
        {
            return GetProgramExecuteRecord(program, machine, null, null)
                .Where(p => p.RENVATECReports.Any(r => r.RENVATECReportSerialNo == serialNo)).ToList();
        }
        #endregion

        #region Report and routine server methods
        /// <summary>
        /// A request of a report method: one element of the name given for each item uid, then
        /// the start and end of the date range.
        /// </summary>
        private ServerRequest RangeRequest(string method, string uidElement, IEnumerable<string> uids, DateTime startDate, DateTime endDate)
        {
            ServerRequest request = new ServerRequest(_spfSessionData, method);
            foreach (var uid in uids)
            {
                request.AddQueryElement(uidElement, uid);
            }
            request.AddQueryElement("StartDate", DateTimeToSPFString(startDate));
            request.AddQueryElement("EndDate", DateTimeToSPFString(endDate));
            return request;
        }

        /// <summary>
        /// The reports of the machines created in the range, sorted on the server.
        /// </summary>
        private StructuredObjectCollection RENVATECWebGetReportData(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate, string sortProperty, string sortOrder)
        {
            try
            {
                ServerRequest request = RangeRequest("RENVATECWebGetReportData", "MachineUID", machines.Select(item => item.UID), startDate, endDate);
                request.AddQueryElement("SortProperty", sortProperty);
                request.AddQueryElement("SortOrder", sortOrder);
                return ServerRequestToList(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// The first queryCount reports in the sort order, or with isCalibration the calibration
        /// records (with their files); a machine UID limits them to that machine.
        /// </summary>
        private StructuredObjectCollection RENVATECWebGetReportDataCount(string queryCount, string sortProperty, string sortOrder, string machineUid, bool isCalibration)
        {
            try
            {
                ServerRequest request = new ServerRequest(_spfSessionData, "RENVATECWebGetReportDataCount");
                request.AddQueryElement("QueryCount", queryCount);
                request.AddQueryElement("SortProperty", sortProperty);
                request.AddQueryElement("SortOrder", sortOrder);
                if (!string.IsNullOrEmpty(machineUid))
                {
                    request.AddQueryElement("MachineUID", machineUid);
                }
                request.AddQueryElement("IsCalibration", isCalibration.ToString());
                return ServerRequestToList(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// The reply lists the report files of the range per time unit (Day or Month):
        /// Reports/Report[@DateTimeUnit]/File[@Name].
        /// </summary>
        private XmlDocument RENVATECWebGetReportDataPerDay(DateTime startDate, DateTime endDate, string dateTimeUnit)
        {
            try
            {
                ServerRequest request = new ServerRequest(_spfSessionData, "RENVATECWebGetReportDataPerDay");
                request.AddQueryElement("StartDate", DateTimeToSPFString(startDate));
                request.AddQueryElement("EndDate", DateTimeToSPFString(endDate));
                request.AddQueryElement("DateTimeUnit", dateTimeUnit);
                return ServerRequestToXml(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// The calibration result files of the machine created in the range.
        /// </summary>
        private StructuredObjectCollection RENVATECGetCalibrationResult(string machineUid, DateTime startDate, DateTime endDate, string sortProperty, string sortOrder)
        {
            try
            {
                ServerRequest request = RangeRequest("RENVATECGetCalibrationResult", "MachineUID", new[] { machineUid }, startDate, endDate);
                request.AddQueryElement("SortProperty", sortProperty);
                request.AddQueryElement("SortOrder", sortOrder);
                return ServerRequestToList(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Each machine with its utilization records of the range below it.
        /// </summary>
        private StructuredObjectCollection RENVATECGetMachinesUtilization(List<RENVATECMachine> machines, DateTime startDate, DateTime endDate)
        {
            try
            {
                ServerRequest request = RangeRequest("RENVATECGetMachinesUtilization", "MachineUID", machines.Select(item => item.UID), startDate, endDate);
                return ServerRequestToList(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// The machine with its records of that class (execute or login records) in the range
        /// below it, and below each record its program and exceptions.
        /// </summary>
        private StructuredObjectCollection RENVATECGetMachineUsingReportData(string className, string machineUid, DateTime startDate, DateTime endDate)
        {
            try
            {
                ServerRequest request = RangeRequest("RENVATECGetMachineUsingReportData", "MachineUID", new[] { machineUid }, startDate, endDate);
                request.AddQueryElement("ClassDefUID", className);
                return ServerRequestToList(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Like RENVATECGetMachineUsingReportData, one machine node for each machine given.
        /// </summary>
        private StructuredObjectCollection RENVATECGetMachinesUsingReportData(string className, List<RENVATECMachine> machines, DateTime startDate, DateTime endDate)
        {
            try
            {
                ServerRequest request = RangeRequest("RENVATECGetMachinesUsingReportData", "MachineUID", machines.Select(item => item.UID), startDate, endDate);
                request.AddQueryElement("ClassDefUID", className);
                return ServerRequestToList(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Each user with the utilization records of the range below it.
        /// </summary>
        private StructuredObjectCollection RENVATECGetUsersUtilization(List<RENVATECUser> users, DateTime startDate, DateTime endDate)
        {
            try
            {
                ServerRequest request = RangeRequest("RENVATECGetUsersUtilization", "UserUID", users.Select(item => item.UID), startDate, endDate);
                return ServerRequestToList(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Each user with the login records of the range below it.
        /// </summary>
        private StructuredObjectCollection RENVATECGetUsersReportData(List<RENVATECUser> users, DateTime startDate, DateTime endDate)
        {
            try
            {
                ServerRequest request = RangeRequest("RENVATECGetUsersReportData", "UserUID", users.Select(item => item.UID), startDate, endDate);
                return ServerRequestToList(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// The temperature records of the machine created in the range.
        /// </summary>
        private IObjectDictionary RENVATECGetMachineTemperatureData(string machineUid, DateTime startDate, DateTime endDate)
        {
            try
            {
                ServerRequest request = RangeRequest("RENVATECGetMachineTemperatureData", "MachineUID", new[] { machineUid }, startDate, endDate);
                return ServerRequestToDictionary(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// The reply lists the user's factories with their machines:
        /// Factories/Factory[@Name]/Machine[@Name].
        /// </summary>
        private XmlDocument RENVATECGetFactoryData()
        {
            ServerRequest request = new ServerRequest(_spfSessionData, "RENVATECGetFactoryData");
            return ServerRequestToXml(request);
        }

        /// <summary>
        /// The reply lists the activities of the users in the range whose operation holds the
        /// keyword (no keyword: all): RENVATECActivities/RENVATECActivity[@USER, @OPERATION, @DATE].
        /// </summary>
        private XmlDocument RENVATECGetActivities(DateTime startDate, DateTime endDate, List<RENVATECUser> users, string keyword)
        {
            try
            {
                ServerRequest request = new ServerRequest(_spfSessionData, "RENVATECGetActivities");
                request.AddQueryElement("StartDate", DateTimeToSPFString(startDate));
                request.AddQueryElement("EndDate", DateTimeToSPFString(endDate));
                if (users != null)
                {
                    foreach (var user in users)
                    {
                        request.AddQueryElement("UserUID", user.UID);
                    }
                }
                if (!string.IsNullOrEmpty(keyword))
                {
                    request.AddQueryElement("Keyword", keyword);
                }
                return ServerRequestToXml(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// The files the program's earlier versions had and its current version no longer has.
        /// </summary>
        private StructuredObjectCollection RENVATECRoutineGetTerminatedFiles(string programUid)
        {
            try
            {
                ServerRequest request = new ServerRequest(_spfSessionData, "RENVATECRoutineGetTerminatedFiles");
                request.AddQueryElement("ProgramUID", programUid);
                return ServerRequestToList(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
            return null;
        }

        /// <summary>
        /// Attaches the given terminated files to the program again; no files sends nothing. The
        /// relationships of the reply are loaded into the session, so its program sees the files.
        /// </summary>
        private void RENVATECRoutineRestoreFiles(RENVATECProgram program, List<RENVATECFile> restoreFiles)
        {
            if (program == null || restoreFiles == null || restoreFiles.Count == 0)
            {
                return;
            }
            try
            {
                ServerRequest request = new ServerRequest(_spfSessionData, "RENVATECRoutineRestoreFiles");
                request.AddQueryElement("ProgramUID", program.UID);
                foreach (var file in restoreFiles)
                {
                    request.AddQueryElement("FileUID", file.UID);
                }
                ServerRequestToDictionary(request);
            }
            catch (Exception e)
            {
                ThrowException(e);
            }
        }
        #endregion
    }
}
