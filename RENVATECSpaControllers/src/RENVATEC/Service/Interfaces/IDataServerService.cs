/*
 * Contract of the DataServer client: the four settings choose the server and whether it is used,
 * connect and close open and drop the link, and the remaining members are the server's operations.
 */
using System;
using System.Collections.Generic;
using RENVATEC.Data;
using RENVATEC.Data.Models;

namespace RENVATEC.Service.Interfaces
{
    /// <summary>
    /// The client of the DataServer: machine hubs and their sensors' data and events, hub
    /// settings, and the VOD frames of measured parts.
    /// </summary>
    public interface IDataServerService
    {
        /// <summary>
        /// When false, connect keeps no client, so every operation after it fails instead of
        /// reaching a server.
        /// </summary>
        bool enabled { get; set; }
        string bindingType { get; set; }
        string dataServerName { get; set; }
        string dataServerSiteName { get; set; }
        /// <summary>
        /// Must follow the settings and precede any operation; calling close and then connect
        /// starts over with the current settings.
        /// </summary>
        void connect();
        void close();
        IList<PulseMachine> GetMachineHubs(IList<RENVATECMachine> machines);
        bool SetMachineHubRelationship(string machineUID, string machineName, List<PulseHub> hubs);
        IList<PulseChartData> GetSensorData(string sensorId, int selectedTimeSpan);
        IList<string> GetAssignedHubs();
        IList<PulseEvent> GetLatestHubEventsForWeb(List<string> hubIds, int numberOfEvents);
        IList<PulseEventReport> GetHubEventsByDate(List<PulseReportingMachineHub> hubs, List<int> eventIds, DateTime startDate, DateTime endDate);
        IList<PulseEventReport> GetLatestHubEventsForReporting(List<PulseReportingMachineHub> hubs, List<int> eventIds, int numberOfEvents);
        IList<PulseHub> GetHubLastUpdateData(List<string> hubIds);
        PulseHub GetHubSettings(string hubUid);
        bool SetDefaultHub(PulseHub hub);
        bool VODFramesExist(UXVODCriteria criteria);
        UXVODMetadata getVODFrameMetaData(UXVODCriteria criteria);
        byte[] getVODFrame(long id);
        byte[] getTheoreticalBinary(long id);
    }
}
