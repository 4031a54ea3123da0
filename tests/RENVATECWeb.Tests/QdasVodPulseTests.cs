/*
 * Tests the endpoints backed by three helper processes, QDASServer, DataServer and PulseBroker,
 * whose ports come from scripts/ports.env. Each test starts from LoggedIn, which signs in and
 * selects Factory A. The session calls that open service connections, GetQdasPartsList and
 * InitializePulseServices, come before the calls that use them. The last test kills all three
 * processes through their pid files in the fixture's run directory and checks how each endpoint
 * degrades. In a finally block it then starts them again with Restart, which waits until each port
 * accepts connections, so the other tests in the shared collection still find them running.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;
using RENVATECStrings.Properties;
using Xunit;

namespace RENVATECWeb.Tests
{
    /// <summary>Q-DAS, VOD frames and Pulse, over the Q-DAS, DataServer and Pulse broker stand-ins.</summary>
    [Collection("web")]
    public class QdasVodPulseTests
    {
        private readonly WebApp app;

        public QdasVodPulseTests(WebApp app)
        {
            this.app = app;
        }

        private Browser LoggedIn()
        {
            var browser = new Browser(app);
            browser.Login();
            // Factory A is made current here because several Pulse and status calls read the
            // factory from the session.
            browser.Get("SetCurrentFactory", ("factoryName", "Factory A"));
            return browser;
        }

        /// <summary>
        /// Picks the status row of revision REV_Housing_B, and Single throws if that row is missing
        /// or repeated.
        /// </summary>
        private static JToken Housing(Browser browser) => browser.Get("GetQdasStatus").Single(r => (string)r["UID"] == "REV_Housing_B");

        /// <summary>
        /// Requests one chart with fixed parameters. The result carries the image as base64 in
        /// Message and an IsSuccess flag.
        /// </summary>
        private static JToken Chart(Browser browser) =>
            browser.Get("getQDASChart", ("Chart", 3100), ("Size", 0), ("Measurements", 5), ("Characteristic.charId", 11), ("Characteristic.partId", 1));

        /// <summary>A port of scripts/ports.env.</summary>
        private static string Port(string key) =>
            File.ReadAllLines(Path.Combine(WebApp.Root, "scripts", "ports.env")).Single(l => l.StartsWith(key + "=")).Split('=')[1].Trim();

        /// <summary>
        /// Reads the raw response body synchronously through Result, so binary content can be
        /// compared byte for byte.
        /// </summary>
        private static byte[] Bytes(Browser browser, string action) => browser.Send("api/Breeze/" + action).Content.ReadAsByteArrayAsync().Result;

        [Fact]
        public void QdasListsThePartsTheirStatusAndCharts()
        {
            var browser = LoggedIn();
            // An empty defaultServerHost yields the loopback host with the QDAS_PORT from
            // ports.env.
            Assert.Equal("http://127.0.0.1:" + Port("QDAS_PORT") + "/QDasWeb/main.html", (string)browser.Get("GetQdasUrl", ("defaultServerHost", "")));
            // The parts list opens the Q-DAS session that the status and the charts use.
            Assert.Equal(new[] { "PRD_Housing", "PRD_Shaft" }, browser.Get("GetQdasPartsList").Select(p => (string)p["UID"]));
            JToken housing = Housing(browser);
            Assert.Equal("11,12,13", (string)housing["QdasCharacteristicIds"]);
            // The flatness has a value above its limit; the wall thickness is not in Q-DAS.
            Assert.Equal(new[] { "OK", "NOK", "OK", null }, housing["Dimensions"].Select(d => (string)d.SelectToken("Characteristic.status")));
            Assert.Equal(5, browser.Get("GetChartTypes").Count());
            byte[] png = Convert.FromBase64String((string)Chart(browser)["Message"]);
            // Bytes 18 and 19 of a PNG are the low 16 bits of the big-endian width in its IHDR
            // header, so this expects the chart to be 350 pixels wide.
            Assert.Equal(350, png[18] * 256 + png[19]);
        }

        [Fact]
        public void VodFramesOfAPartAreListedAndDownloaded()
        {
            var browser = LoggedIn();
            // Initializes the Pulse services for this session before any VOD call.
            browser.Get("InitializePulseServices");
            Assert.False((bool)browser.Get("VODFramesExist", ("partName", "Housing assembly"), ("partVersion", "Z")));
            Assert.True((bool)browser.Get("VODFramesExist", ("partName", "Housing assembly"), ("partVersion", "B")));
            // The metadata arrives as a JSON string inside Message and is parsed a second time.
            JObject metadata = JObject.Parse((string)browser.Get("getVODFrameMetaData", ("partName", "Housing assembly"), ("partVersion", "B"), ("numberOfTransactions", 2))["Message"]);
            Assert.Equal(new[] { "9003", "9004" }, metadata["vodFrames"].Select(f => (string)f["frameId"]));
            // The frame id is one listed in the metadata, and cadId is read as a number to build
            // the model request.
            byte[] frame = Bytes(browser, "getVODFrame?id=9003"), model = Bytes(browser, "getTheoreticalBinary?id=" + (long)metadata["cadId"]);
            // Each is a whole PNG image and nothing more.
            Assert.All(new[] { frame, model }, png => Assert.Equal("PNG IEND", Encoding.ASCII.GetString(png, 1, 3) + " " + Encoding.ASCII.GetString(png, png.Length - 8, 4)));
            // The frame and the model must be different images, not the same file served twice.
            Assert.NotEqual(frame, model);
        }

        [Fact]
        public void PulseMachinesHubsSensorsEventsAndSettings()
        {
            var browser = LoggedIn();
            Assert.True((bool)browser.Get("InitializePulseServices")["IsSuccess"]);
            JToken machines = browser.Get("GetPulseMachines", ("factoryUID", "FAC_A"), ("reloadFactory", true))["PulseMachines"];
            // Those with hubs come first.
            Assert.Equal(new[] { "MAC_1", "MAC_2" }, machines.Take(2).Select(m => (string)m["UID"]).OrderBy(u => u));
            // No machine after the first two may have Pulse data, which checks that the machines
            // with hubs come first.
            Assert.DoesNotContain(machines.Skip(2), m => (bool)m["HasPulseData"]);
            Assert.Equal(4, machines.Single(m => (string)m["UID"] == "MAC_1")["PulseSensors"].Count());

            // The spare hub goes to Gauge-01, and back.
            Assert.True((bool)browser.Get("SavePulseMachineHubs", ("machineUID", "MAC_3"), ("machineName", "Gauge-01"), ("hubsJson", "[{\"UID\":\"HUB-7F3A03\"}]")));
            Assert.True((bool)browser.Get("GetPulseFactoryData", ("factoryUID", "FAC_A"), ("reloadFactory", false))["PulseMachines"].Single(m => (string)m["UID"] == "MAC_3")["HasPulseData"]);
            // With the spare hub assigned, every hub reports IsAssigned.
            Assert.True(browser.Get("GetAvailablePulseHubs").All(h => (bool)h["IsAssigned"]));
            browser.Get("SavePulseMachineHubs", ("machineUID", "MAC_3"), ("machineName", "Gauge-01"), ("hubsJson", "[]"));
            // RefreshFactoryData returns its machines under RENVATECMachines rather than
            // PulseMachines.
            Assert.True((bool)browser.Get("RefreshFactoryData", ("factoryUID", "FAC_A"), ("isRefreshStatus", true))["RENVATECMachines"].Single(m => (string)m["UID"] == "MAC_1")["HasPulseData"]);

            // A span of 1 is expected to give about 60 samples, and the range tolerates one more
            // or one fewer.
            Assert.InRange(browser.Get("GetSensorData", ("sensorId", "SEN-7F3A01-1"), ("selectedTimeSpan", 1)).Count(), 59, 61);
            Assert.Contains(browser.Get("GetPulseBrokerStatusMessages"), m => (string)m["Name"] == "Hub spare" && (string)m["LastKnownStatus"] == "Disconnected");
            Assert.InRange(browser.Get("GetPulseEvents", ("hubsJson", "[\"HUB-7F3A02\"]")).Count(), 1, 25);
            JToken report = browser.Get("GetPulseEventReportData", ("hubsJson", "[{\"MachineName\":\"CMM-01\",\"HubUID\":\"HUB-7F3A01\"}]"), ("eventsJson", "[\"pcdmisEvent\"]"),
                ("startDate", ""), ("endDate", ""), ("numberOfEvents", 5), ("selectedEventsOption", "latest"));
            // The report holds the two pcdmisEvent entries of CMM-01's hub, with the finished
            // event before the started one.
            Assert.Equal(new[] { "Housing check finished", "Housing check started" }, report.Select(e => (string)e["EventText"]));
            Assert.Equal("HUB-7F3A03", (string)browser.Get("GetHubDataTimeStamp", ("hubsJson", "[\"HUB-7F3A03\"]")).Single()["UID"]);

            // The DataServer stand-in keeps the default hub set until it stops.
            Assert.Equal(4, browser.Get("GetDefaultHub")["PulseSensors"].Count());
            // The new name persists in the DataServer process until that process stops.
            Assert.True((bool)browser.Get("SetDefaultHub", ("hubsJson", "[{\"Name\":\"Renamed\"}]")));
            Assert.Equal("Renamed", (string)browser.Get("GetDefaultHub")["Name"]);
            // The address combines the loopback host with DATASERVER_PORT from ports.env.
            Assert.Equal("127.0.0.1:" + Port("DATASERVER_PORT"), (string)browser.Get("GetECServiceConfig")["DataServerAddress"]);
            Assert.Equal(30, (int)browser.Get("GetPulseDashboardConfig")["RefreshInterval"]);
        }

        [Fact]
        public void WithTheStandInsStoppedEachAnswersAsForAnUnreachableServer()
        {
            var browser = LoggedIn();
            browser.Get("InitializePulseServices");
            browser.Get("GetQdasPartsList");
            // Each entry pairs a process name, which is also the stem of its pid and log files,
            // with its key in ports.env.
            var standIns = new[] { ("QDASServer", "QDAS_PORT"), ("DataServer", "DATASERVER_PORT"), ("PulseBroker", "PULSEBROKER_PORT") };
            try
            {
                foreach (var (name, _) in standIns)
                {
                    // Each pid file holds the id that was written when the process started.
                    Process.GetProcessById(int.Parse(File.ReadAllText(Path.Combine(app.RunDir, name + ".pid")).Trim())).Kill();
                }
                // Gives the killed processes time to release their ports before the requests
                // below.
                Thread.Sleep(500);
                // With QDASServer gone, the parts list is empty and the statuses and the chart
                // fail without an HTTP error.
                Assert.Empty(browser.Get("GetQdasPartsList"));
                Assert.All(Housing(browser)["Dimensions"], d => Assert.Null((string)d.SelectToken("Characteristic.status")));
                Assert.False((bool)Chart(browser)["IsSuccess"]);
                Assert.False((bool)browser.Get("VODFramesExist", ("partName", "Housing assembly"), ("partVersion", "B")));
                // With the services gone, GetPulseMachines fails with an HTTP error whose message
                // carries the endpoint-failure resource text.
                var e = Assert.Throws<System.Net.Http.HttpRequestException>(() => browser.Get("GetPulseMachines", ("factoryUID", "FAC_A"), ("reloadFactory", true)));
                Assert.Contains(Resources.Pulse_ServiceEndpointException, e.Message);
                Assert.Equal(JTokenType.Null, browser.Get("GetPulseBrokerStatusMessages").Type);
                // InitializePulseServices reports the failure in its Message text instead of
                // throwing.
                Assert.Equal(Resources.Pulse_DataServerService, (string)browser.Get("InitializePulseServices")["Message"]);
            }
            finally
            {
                // Runs even when an assertion above fails, so the processes are back for the rest
                // of the collection.
                foreach (var (name, portKey) in standIns)
                {
                    Restart(name, portKey);
                }
            }
            // The same session lists both parts again and reconnects, so recovery needs no new
            // login.
            Assert.Equal(2, browser.Get("GetQdasPartsList").Count());
            Assert.True((bool)browser.Get("InitializePulseServices")["IsSuccess"]);
        }

        /// <summary>Starts a stand-in again as scripts/start.sh does, and waits until it listens.</summary>
        private void Restart(string name, string portKey)
        {
            string port = Port(portKey);
            // The path of the Debug net48 build of the named process under stubs.
            string exe = Path.Combine(WebApp.Root, "stubs", name, "bin", "Debug", "net48", name + ".exe");
            // bash runs mono on the exe in the background, with $0 the exe, $1 the port and $2 the
            // name. It appends the output to name.log in RunDir and writes the pid to name.pid,
            // the file the kill loop reads.
            var start = new ProcessStartInfo("bash", "-c 'mono \"$0\" $1 >>\"$2.log\" 2>&1 & echo $! >\"$2.pid\"' \"" + exe + "\" " + port + " " + name)
            {
                UseShellExecute = false,
                WorkingDirectory = app.RunDir
            };
            // This waits only for bash, which exits once the process is in the background.
            Process.Start(start).WaitForExit();
            // Polls with up to 100 connection attempts 200 ms apart, about 20 seconds in all. The
            // first accepted connection returns, and after the last failure the method returns
            // without throwing.
            for (int i = 0; i < 100; i++)
            {
                try
                {
                    using (new TcpClient("127.0.0.1", int.Parse(port)))
                    {
                        return;
                    }
                }
                catch (SocketException)
                {
                    Thread.Sleep(200);
                }
            }
        }
    }
}
