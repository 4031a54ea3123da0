// Stand-in for the DataServer: an HttpListener program on 127.0.0.1 answering, as POSTs of JSON
// (see ../PulseBroker/Pulse.cs), the machines' Pulse hubs and their relationships, the sensors'
// recorded data, the hubs' events, hub settings and the default hub's, and the VOD frames of
// measured parts. Hubs and sensor signals come from Hubs.xml (shared with the Pulse broker
// stand-in); machines, listed events, the default hub and the VOD transactions from
// DataServer.xml. Relationships and the default hub are kept in memory once changed.
// Start: mono DataServer.exe [port [data file [hubs file]]]; defaults from DataServer.exe.config
// (Port, DataFile, HubsFile).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;

namespace PulseStandIn
{
    class PulseEventRecord { public Hub Hub; public DateTime Time; public int Id; public State State; public string Type, Text, Description; }

    static class Program
    {
        /// <summary>The event ids of a sensor type entering its warning band, and its critical band.</summary>
        static readonly Dictionary<string, int[]> EventIds = new Dictionary<string, int[]>
        {
            { "Temperature", new[] { 12, 19 } }, { "Humidity", new[] { 14, 18 } }, { "Crash", new[] { 10, 24 } },
            { "Vibration", new[] { 11, 23 } }, { "Pressure", new[] { 34, 35 } }, { "Light", new[] { 40, 41 } }
        };

        static List<Hub> hubs;
        static List<JObject> machines;
        static JObject defaultHub;
        static List<PulseEventRecord> listedEvents;
        static XElement data;

        static void Main(string[] args)
        {
            data = Pulse.Load(args, 1, "DataFile", "DataServer.xml");
            hubs = Pulse.Hubs(Pulse.Load(args, 2, "HubsFile", "Hubs.xml"));
            machines = data.Elements("Machine").Select(m => new JObject
            {
                ["UID"] = (string)m.Attribute("UID"), ["Name"] = (string)m.Attribute("Name"),
                ["PulseHubs"] = new JArray(m.Elements("Hub").Select(h => Assigned(hubs.First(x => x.Uid == (string)h.Attribute("UID")).ToJson(), (string)m.Attribute("UID"))))
            }).ToList();
            XElement d = data.Element("DefaultHub");
            var template = new Hub { Uid = (string)d.Attribute("UID"), Name = (string)d.Attribute("Name"), Online = true, LastContact = DateTime.MaxValue };
            template.Sensors = d.Elements("Sensor").Select(s => new Sensor { Hub = template, Data = s }).ToList();
            defaultHub = new JObject { ["UID"] = template.Uid, ["ID"] = template.Uid, ["Name"] = template.Name, ["PulseSensors"] = new JArray(template.Sensors.Select(s => s.ToJson(false))) };
            listedEvents = data.Elements("Event").Select(e => new PulseEventRecord
            {
                Hub = hubs.First(h => h.Uid == (string)e.Attribute("Hub")), Time = Pulse.Started.AddMinutes(-(double)e.Attribute("MinutesAgo")),
                Id = (int)e.Attribute("Id"), State = (State)Enum.Parse(typeof(State), (string)e.Attribute("State")),
                Type = (string)e.Attribute("Type"), Text = (string)e.Attribute("Text"), Description = (string)e.Attribute("Description")
            }).ToList();
            Pulse.Serve(args, "DataServer (" + machines.Count + " machines with hubs)", "8093", Call);
        }

        static JObject Assigned(JObject hub, string machineUid)
        {
            hub["MachineUID"] = machineUid;
            hub["IsAssigned"] = true;
            return hub;
        }

        static List<string> Strings(JToken list) => list == null || list.Type == JTokenType.Null ? new List<string>() : list.Select(t => (string)t).ToList();

        static IEnumerable<JObject> AssignedHubs => machines.SelectMany(m => m["PulseHubs"].Cast<JObject>());

        static JToken Call(string op, JObject a)
        {
            switch (op)
            {
                case "Connect":
                    return true;
                // The machines of those UIDs that have hubs, each hub with its current state and last data time.
                case "GetMachineHubs":
                    var uids = Strings(a["machineUids"]);
                    return new JArray(machines.Where(m => uids.Contains((string)m["UID"])).Select(m =>
                    {
                        var copy = (JObject)m.DeepClone();
                        foreach (JObject hub in copy["PulseHubs"]) Refresh(hub);
                        return copy;
                    }));
                // The machine's hubs become the given ones (taken from any other machine); none removes the machine.
                case "SetMachineHubRelationship":
                    string machineUid = (string)a["machineUID"];
                    if (string.IsNullOrEmpty(machineUid)) return false;
                    var given = ((a["hubs"] as JArray) ?? new JArray()).Cast<JObject>().ToList();
                    var givenUids = given.Select(h => (string)h["UID"]).ToList();
                    machines.RemoveAll(m => (string)m["UID"] == machineUid);
                    foreach (JObject m in machines) m["PulseHubs"] = new JArray(m["PulseHubs"].Where(h => !givenUids.Contains((string)h["UID"])));
                    machines.RemoveAll(m => !m["PulseHubs"].Any());
                    if (given.Count > 0) machines.Add(new JObject { ["UID"] = machineUid, ["Name"] = (string)a["machineName"], ["PulseHubs"] = new JArray(given.Select(h => Assigned(h, machineUid))) });
                    return true;
                case "GetAssignedHubs":
                    return new JArray(AssignedHubs.Select(h => (string)h["UID"]));
                // The sensor's measurements of the last selectedTimeSpan hours, at most 500 (evenly thinned).
                case "GetSensorData":
                    Sensor sensor = hubs.SelectMany(h => h.Sensors).FirstOrDefault(s => s.Uid == (string)a["sensorId"]);
                    if (sensor == null) return new JArray();
                    DateTime now = DateTime.UtcNow;
                    var times = sensor.Times(now.AddHours(-Math.Max(0, (int?)a["selectedTimeSpan"] ?? 0)), now).ToList();
                    int step = Math.Max(1, (times.Count + 499) / 500);
                    return new JArray(times.Where((t, i) => (times.Count - 1 - i) % step == 0).Select(t => new JObject { ["TimeStamp"] = t, ["SensorValue"] = sensor.Value(t) }));
                case "GetLatestHubEventsForWeb":
                    return new JArray(Latest(Strings(a["hubIds"]), null, (int)a["numberOfEvents"]).Select(e => new JObject
                    {
                        ["UID"] = e.Hub.Uid + "-" + e.Id + "-" + e.Time.Ticks, ["EventId"] = e.Id, ["EventText"] = e.Text,
                        ["EventDateTime"] = e.Time, ["EventSensorType"] = e.Type, ["EventState"] = (int)e.State
                    }));
                case "GetHubEventsByDate":
                    return Report(a, (ids, filter) => Events(ids, a["startDate"].Value<DateTime>(), a["endDate"].Value<DateTime>()).Where(filter).OrderByDescending(e => e.Time));
                case "GetLatestHubEventsForReporting":
                    return Report(a, (ids, filter) => Latest(ids, filter, (int)a["numberOfEvents"]));
                case "GetHubLastUpdateData":
                    var hubIds = Strings(a["hubIds"]);
                    return new JArray(hubs.Where(h => hubIds.Contains(h.Uid)).Select(h => h.ToJson()));
                // A hub's settings as last saved with a machine, else as recorded; the default hub's as set.
                case "GetHubSettings":
                    string hubUid = (string)a["hubUid"];
                    if (hubUid == (string)defaultHub["UID"]) return defaultHub;
                    JObject settings = AssignedHubs.FirstOrDefault(h => (string)h["UID"] == hubUid) ?? hubs.FirstOrDefault(h => h.Uid == hubUid)?.ToJson();
                    if (settings != null) Refresh(settings = (JObject)settings.DeepClone());
                    return settings;
                // The given hub's settings become the default hub's.
                case "SetDefaultHub":
                    if (!(a["hub"] is JObject hubSettings)) return false;
                    hubSettings["UID"] = defaultHub["UID"];
                    defaultHub = hubSettings;
                    return true;
                case "VODFramesExist":
                    return Frames(a["criteria"] as JObject).Any();
                case "getVODFrameMetaData":
                    var found = Frames(a["criteria"] as JObject).ToList();
                    XElement vod = found.FirstOrDefault()?.Parent;
                    return new JObject
                    {
                        ["vodFrames"] = new JArray(found.Select(f => new JObject { ["frameId"] = (string)f.Attribute("Id"), ["name"] = (string)f.Attribute("Name") })),
                        ["cadId"] = (long?)vod?.Attribute("CadId") ?? 0, ["cadMetaDataURL"] = (string)vod?.Attribute("CadUrl") ?? "", ["cadMetaDataName"] = (string)vod?.Attribute("CadName") ?? ""
                    };
                case "getVODFrame":
                    XElement frame = data.Elements("Vod").Elements("Frame").FirstOrDefault(f => (long)f.Attribute("Id") == (long)a["id"]);
                    if (frame == null) throw new ArgumentException("There is no VOD frame " + a["id"] + ".");
                    return Image(frame.Parent, frame);
                case "getTheoreticalBinary":
                    XElement cad = data.Elements("Vod").FirstOrDefault(v => (long)v.Attribute("CadId") == (long)a["id"]);
                    if (cad == null) throw new ArgumentException("There is no CAD model " + a["id"] + ".");
                    return Image(cad, null);
            }
            throw new MissingMethodException();
        }

        /// <summary>Sets a stored hub's state, last data time and its known sensors' states to the current ones.</summary>
        static void Refresh(JObject json)
        {
            Hub hub = hubs.FirstOrDefault(h => h.Uid == (string)json["UID"]);
            if (hub == null) return;
            json["HubState"] = (int)hub.State;
            json["LastDataReceived"] = hub.LastData;
            foreach (JObject s in (json["PulseSensors"] as JArray ?? new JArray()).OfType<JObject>())
            {
                Sensor sensor = hub.Sensors.FirstOrDefault(x => x.Uid == (string)s["UID"]);
                if (sensor != null) s["SensorState"] = (int)sensor.Current();
            }
        }

        /// <summary>
        /// The hubs' events in [from, to]: each time a sensor's measurement enters its warning band
        /// or its critical band from a milder state (a faulty sensor's are not counted), and the
        /// events DataServer.xml lists.
        /// </summary>
        static IEnumerable<PulseEventRecord> Events(ICollection<string> hubIds, DateTime from, DateTime to)
        {
            foreach (Hub hub in hubs.Where(h => hubIds.Contains(h.Uid)))
                foreach (Sensor sensor in hub.Sensors.Where(s => (bool?)s.Data.Attribute("Fault") != true && EventIds.ContainsKey(s.Type)))
                {
                    State before = sensor.Classify(sensor.Value(from.AddSeconds(-sensor.Interval)));
                    foreach (DateTime t in sensor.Times(from, to))
                    {
                        double value = sensor.Value(t);
                        State state = sensor.Classify(value);
                        if (state < before && state != State.Ok)
                        {
                            double[] band = sensor.Band(state.ToString());
                            yield return new PulseEventRecord
                            {
                                Hub = hub, Time = t, State = state, Type = sensor.Type, Id = EventIds[sensor.Type][state == State.Warning ? 0 : 1],
                                Description = sensor.Type + " " + state, Text = string.Format(CultureInfo.InvariantCulture, "{0}: {1} outside the {2} band {3} to {4}", sensor.Name, value, state.ToString().ToLowerInvariant(), band[0], band[1])
                            };
                        }
                        before = state;
                    }
                }
            foreach (PulseEventRecord e in listedEvents.Where(e => hubIds.Contains(e.Hub.Uid) && e.Time >= from && e.Time <= to)) yield return e;
        }

        /// <summary>The latest events (of the filter), looking back a day at a time over 30 days.</summary>
        static List<PulseEventRecord> Latest(ICollection<string> hubIds, Func<PulseEventRecord, bool> filter, int count)
        {
            var found = new List<PulseEventRecord>();
            DateTime to = DateTime.UtcNow;
            for (int day = 0; day < 30 && found.Count < count; day++, to = to.AddDays(-1))
                found.AddRange(Events(hubIds, to.AddDays(-1).AddTicks(1), to).Where(filter ?? (e => true)).OrderByDescending(e => e.Time));
            return found.Take(Math.Max(0, count)).ToList();
        }

        /// <summary>Events of the given event ids for the given machines' hubs, as report lines naming the machine.</summary>
        static JArray Report(JObject a, Func<ICollection<string>, Func<PulseEventRecord, bool>, IEnumerable<PulseEventRecord>> events)
        {
            var machineHubs = ((a["hubs"] as JArray) ?? new JArray()).Select(h => new { Hub = (string)h["HubUID"], Machine = (string)h["MachineName"] }).ToList();
            var eventIds = ((a["eventIds"] as JArray) ?? new JArray()).Select(i => (int)i).ToList();
            return new JArray(events(machineHubs.Select(m => m.Hub).ToList(), e => eventIds.Contains(e.Id)).Select(e => new JObject
            {
                ["Machine"] = machineHubs.First(m => m.Hub == e.Hub.Uid).Machine, ["EventDescription"] = e.Description, ["EventText"] = e.Text, ["EventDateTime"] = e.Time
            }));
        }

        /// <summary>
        /// The frames of the part and version named (the version where given), within the dates
        /// where given, the latest numberOfTransactions of them where above 0, oldest first.
        /// </summary>
        static IEnumerable<XElement> Frames(JObject criteria)
        {
            if (criteria == null) return Enumerable.Empty<XElement>();
            string part = (string)criteria["partName"], version = (string)criteria["partVersion"];
            DateTime? start = (DateTime?)criteria["startDate"], end = (DateTime?)criteria["endDate"];
            Func<XElement, DateTime> time = f => Pulse.Started.AddMinutes(-(double)f.Attribute("MinutesAgo"));
            var frames = data.Elements("Vod")
                .Where(v => string.Equals((string)v.Attribute("Part"), part, StringComparison.OrdinalIgnoreCase) && (string.IsNullOrEmpty(version) || string.Equals((string)v.Attribute("Version"), version, StringComparison.OrdinalIgnoreCase)))
                .Elements("Frame").Where(f => (start == null || time(f) >= start) && (end == null || time(f) <= end)).OrderBy(time).ToList();
            int n = (int?)criteria["numberOfTransactions"] ?? 0;
            return n > 0 ? frames.Skip(Math.Max(0, frames.Count - n)) : frames;
        }

        /// <summary>
        /// A frame as a PNG of the part's Grid ("columns rows") of measured points, each coloured by
        /// its deviation Offset + Slope * (column position - 0.5) against the Tolerance, blue below
        /// nominal through green to red above; without a frame, the nominal model in grey.
        /// </summary>
        static byte[] Image(XElement vod, XElement frame)
        {
            int[] grid = ((string)vod.Attribute("Grid") ?? "8 6").Split(' ').Select(int.Parse).ToArray();
            const int cell = 12;
            using (var bmp = new Bitmap(grid[0] * cell, grid[1] * cell))
            using (Graphics g = Graphics.FromImage(bmp))
            {
                g.Clear(Color.White);
                for (int x = 0; x < grid[0]; x++)
                    for (int y = 0; y < grid[1]; y++)
                    {
                        Color color = Color.LightGray;
                        if (frame != null)
                        {
                            double d = (double)frame.Attribute("Offset") + (double)frame.Attribute("Slope") * ((double)x / Math.Max(1, grid[0] - 1) - 0.5);
                            double r = Math.Max(-1, Math.Min(1, d / (double)vod.Attribute("Tolerance")));
                            color = r < 0 ? Color.FromArgb(0, (int)(200 * (1 + r)), (int)(-255 * r)) : Color.FromArgb((int)(255 * r), (int)(200 * (1 - r)), 0);
                        }
                        using (var brush = new SolidBrush(color)) g.FillRectangle(brush, x * cell, y * cell, cell - 1, cell - 1);
                    }
                var bytes = new MemoryStream();
                bmp.Save(bytes, ImageFormat.Png);
                return bytes.ToArray();
            }
        }
    }
}
