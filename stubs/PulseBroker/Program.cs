// Stand-in for the Pulse broker (the edge client service that sees the Pulse hubs live): an
// HttpListener program on 127.0.0.1 answering Connect, GetSensorStates, GetAvailablePulseHubs and
// GetPulseBrokerStatusMessages from the hubs and sensor signals of Hubs.xml (see Pulse.cs).
// Start: mono PulseBroker.exe [port [hubs file]]; defaults from PulseBroker.exe.config (Port, HubsFile).
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace PulseStandIn
{
    static class Program
    {
        static void Main(string[] args)
        {
            List<Hub> hubs = Pulse.Hubs(Pulse.Load(args, 1, "HubsFile", "Hubs.xml"));
            var sensors = hubs.SelectMany(h => h.Sensors).ToDictionary(s => s.Uid);
            Pulse.Serve(args, "Pulse broker (" + hubs.Count + " hubs)", "8094", (op, a) =>
            {
                switch (op)
                {
                    case "Connect":
                        return true;
                    // Each known sensor's current state as a number (Status), under its UID (ID), with its settings.
                    case "GetSensorStates":
                        return new JArray(((JArray)a["sensorIds"] ?? new JArray()).Select(id => (string)id).Where(id => id != null && sensors.ContainsKey(id)).Select(id =>
                        {
                            JObject json = sensors[id].ToJson(false);
                            json["ID"] = id;
                            json["Status"] = (int)sensors[id].Current();
                            return json;
                        }));
                    case "GetAvailablePulseHubs":
                        return new JArray(hubs.Select(h => h.ToJson()));
                    // The broker's own status, then each hub's: its state, as of its last measurement.
                    case "GetPulseBrokerStatusMessages":
                        return new JArray(new[] { new JObject { ["Name"] = "Pulse broker", ["LastKnownStatus"] = "Running", ["Time"] = Pulse.Started } }
                            .Concat(hubs.Select(h => new JObject { ["Name"] = h.Name, ["LastKnownStatus"] = h.State.ToString(), ["Time"] = h.LastData })));
                }
                throw new MissingMethodException();
            });
        }
    }
}
