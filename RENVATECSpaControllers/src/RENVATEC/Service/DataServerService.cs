/*
 * Wraps a JsonServiceClient built from the four public settings and forwards each operation by its
 * name. Each operation packs its parameters into an anonymous object whose property names are the
 * parameter names. connect must run after the settings are filled and before any operation, and it
 * stores the client only once the DataServer has answered its Connect call. close drops the
 * client, and the private Call refuses every operation while no client is held, so the same
 * instance can be connected again with new settings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RENVATEC.Data;
using RENVATEC.Data.Models;
using RENVATEC.Service.Interfaces;
using Service.Pulse;

namespace RENVATEC.Service
{
    /// <summary>
    /// Client of the DataServer at {bindingType}://{dataServerName}/{dataServerSiteName}; each call is
    /// the DataServer operation of the same name. While disabled or closed every call is refused.
    /// </summary>
    public class DataServerService : IDataServerService
    {
        /// <summary>
        /// Null until connect succeeds while enabled, and null again after close or after a connect
        /// that is disabled or fails; Call tests it before each operation.
        /// </summary>
        private JsonServiceClient client;

        public bool enabled { get; set; }
        public string bindingType { get; set; }
        public string dataServerName { get; set; }
        public string dataServerSiteName { get; set; }

        public void connect()
        {
            // Cleared first so that a disabled or failing reconnect leaves no client from the
            // previous settings: with enabled false the method returns here, and every later call
            // throws.
            client = null;
            if (!enabled)
            {
                return;
            }
            var candidate = new JsonServiceClient(bindingType, dataServerName, null, dataServerSiteName);
            // The client is stored only after Connect returns; if Connect throws, client stays
            // null from the line above and the exception reaches the caller.
            candidate.Call<bool>("Connect", null);
            client = candidate;
        }

        public void close()
        {
            client = null;
        }

        private T Call<T>(string operation, object arguments)
        {
            if (client == null)
            {
                throw new InvalidOperationException("The DataServer service is not enabled or not connected.");
            }
            return client.Call<T>(operation, arguments);
        }

        public IList<PulseMachine> GetMachineHubs(IList<RENVATECMachine> machines)
        {
            // Only the machines' UIDs are sent, as a list named machineUids; a null machines list
            // throws from Select before any call is made.
            return Call<List<PulseMachine>>("GetMachineHubs", new { machineUids = machines.Select(m => m.UID).ToList() });
        }

        public bool SetMachineHubRelationship(string machineUID, string machineName, List<PulseHub> hubs)
        {
            return Call<bool>("SetMachineHubRelationship", new { machineUID, machineName, hubs });
        }

        public IList<PulseChartData> GetSensorData(string sensorId, int selectedTimeSpan)
        {
            return Call<List<PulseChartData>>("GetSensorData", new { sensorId, selectedTimeSpan });
        }

        public IList<string> GetAssignedHubs()
        {
            return Call<List<string>>("GetAssignedHubs", null);
        }

        public IList<PulseEvent> GetLatestHubEventsForWeb(List<string> hubIds, int numberOfEvents)
        {
            return Call<List<PulseEvent>>("GetLatestHubEventsForWeb", new { hubIds, numberOfEvents });
        }

        public IList<PulseEventReport> GetHubEventsByDate(List<PulseReportingMachineHub> hubs, List<int> eventIds, DateTime startDate, DateTime endDate)
        {
            return Call<List<PulseEventReport>>("GetHubEventsByDate", new { hubs, eventIds, startDate, endDate });
        }

        public IList<PulseEventReport> GetLatestHubEventsForReporting(List<PulseReportingMachineHub> hubs, List<int> eventIds, int numberOfEvents)
        {
            return Call<List<PulseEventReport>>("GetLatestHubEventsForReporting", new { hubs, eventIds, numberOfEvents });
        }

        public IList<PulseHub> GetHubLastUpdateData(List<string> hubIds)
        {
            return Call<List<PulseHub>>("GetHubLastUpdateData", new { hubIds });
        }

        public PulseHub GetHubSettings(string hubUid)
        {
            return Call<PulseHub>("GetHubSettings", new { hubUid });
        }

        public bool SetDefaultHub(PulseHub hub)
        {
            return Call<bool>("SetDefaultHub", new { hub });
        }

        public bool VODFramesExist(UXVODCriteria criteria)
        {
            return Call<bool>("VODFramesExist", new { criteria });
        }

        public UXVODMetadata getVODFrameMetaData(UXVODCriteria criteria)
        {
            return Call<UXVODMetadata>("getVODFrameMetaData", new { criteria });
        }

        public byte[] getVODFrame(long id)
        {
            return Call<byte[]>("getVODFrame", new { id });
        }

        public byte[] getTheoreticalBinary(long id)
        {
            return Call<byte[]>("getTheoreticalBinary", new { id });
        }
    }
}
