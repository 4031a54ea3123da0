// Stand-in for the Pulse broker and the DataServer (this file is compiled into both): the Pulse
// hubs and sensors of Hubs.xml, each sensor's signal (the same in both programs, so the broker's
// live states and the DataServer's recorded data agree), and the JSON-over-HTTP host both serve
// with: each operation is a POST to <any path>/<operation> whose body is one JSON object of named
// arguments and whose reply is the JSON of the result; an unknown operation (MissingMethodException) is a 404, a failure a 500.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace PulseStandIn
{
    /// <summary>The sensor states as the clients number them, most severe first.</summary>
    enum State { Critical, Error, Warning, Disconnected, Ok }

    class Sensor
    {
        public Hub Hub;
        public XElement Data;
        public string Uid => (string)Data.Attribute("UID");
        public string Type => (string)Data.Attribute("Type");
        public string Name => (string)Data.Attribute("Name");
        double Attr(string name) => (double?)Data.Attribute(name) ?? 0;

        /// <summary>Seconds between two measurements (Rate is measurements per minute).</summary>
        public int Interval => (int)Math.Max(1, 60 / ((double?)Data.Attribute("Rate") ?? 1));

        public double[] Band(string name)
        {
            var parts = ((string)Data.Attribute(name) ?? "").Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
            return parts.Length == 2 ? parts.Select(p => double.Parse(p, CultureInfo.InvariantCulture)).ToArray() : null;
        }

        /// <summary>
        /// The value measured at a time: Base + Amplitude * sin(2 pi t / Period minutes + Phase
        /// degrees), plus Noise times a pseudo-random number in [-1, 1] fixed by the sensor and the
        /// measurement's index.
        /// </summary>
        public double Value(DateTime t)
        {
            long index = (long)((t - Pulse.Epoch).TotalSeconds / Interval);
            double minutes = index * Interval / 60.0, period = Attr("Period") > 0 ? Attr("Period") : 60;
            ulong h = 1469598103934665603UL;
            foreach (char c in Uid + "#" + index) h = (h ^ c) * 1099511628211UL;
            double noise = (h % 20001) / 10000.0 - 1;
            return Math.Round(Attr("Base") + Attr("Amplitude") * Math.Sin(2 * Math.PI * minutes / period + Attr("Phase") * Math.PI / 180) + Attr("Noise") * noise, 4);
        }

        /// <summary>The times of the measurements in [from, to], up to the hub's last contact.</summary>
        public IEnumerable<DateTime> Times(DateTime from, DateTime to)
        {
            if (to > Hub.LastContact) to = Hub.LastContact;
            long first = (long)Math.Ceiling((from - Pulse.Epoch).TotalSeconds / Interval), last = (long)Math.Floor((to - Pulse.Epoch).TotalSeconds / Interval);
            for (long i = first; i <= last; i++) yield return Pulse.Epoch.AddSeconds(i * Interval);
        }

        /// <summary>A value's state against the sensor's Critical and Warning bands.</summary>
        public State Classify(double value)
        {
            double[] critical = Band("Critical"), warning = Band("Warning");
            if (critical != null && (value < critical[0] || value > critical[1])) return State.Critical;
            if (warning != null && (value < warning[0] || value > warning[1])) return State.Warning;
            return State.Ok;
        }

        /// <summary>Now: Error for a faulty sensor, Disconnected while its hub is out of contact, else its last value's state.</summary>
        public State Current()
        {
            if ((bool?)Data.Attribute("Fault") == true) return State.Error;
            if (!Hub.Online) return State.Disconnected;
            return Classify(Value(Times(DateTime.UtcNow.AddSeconds(-Interval), DateTime.UtcNow).Last()));
        }

        static JObject Tolerance(double[] band) => band == null ? null : new JObject { ["LowValue"] = band[0], ["HighValue"] = band[1] };

        /// <summary>The sensor as the clients' PulseSensor; its state where asked for.</summary>
        public JObject ToJson(bool withState)
        {
            double[] range = Band("Range") ?? new[] { 0.0, 1.0 };
            var json = new JObject
            {
                ["ID"] = (string)Data.Attribute("ID"), ["UID"] = Uid, ["Name"] = Name, ["SensorType"] = Type,
                ["Location"] = (string)Data.Attribute("Location"), ["HubUID"] = Hub?.Uid,
                ["CriticalTolerance"] = Tolerance(Band("Critical")), ["WarningTolerance"] = Tolerance(Band("Warning")), ["SwingTolerance"] = Tolerance(Band("Swing")),
                ["MeasurementRate"] = (double?)Data.Attribute("Rate") ?? 1, ["DomainValueLow"] = range[0], ["DomainValueHigh"] = range[1],
                ["IsPersisted"] = true, ["IsSelected"] = true
            };
            if (withState) json["SensorState"] = (int)Current();
            return json;
        }
    }

    class Hub
    {
        public string Uid, Id, Name;
        public bool Online;
        public DateTime LastContact;
        public List<Sensor> Sensors;

        /// <summary>The most severe state of its sensors (Disconnected while out of contact).</summary>
        public State State => !Online ? State.Disconnected : Sensors.Select(s => s.Current()).DefaultIfEmpty(State.Ok).Min();

        /// <summary>The time of its last measurement.</summary>
        public DateTime LastData
        {
            get
            {
                DateTime now = DateTime.UtcNow;
                return Online ? Sensors.Select(s => s.Times(now.AddSeconds(-s.Interval), now).Last()).DefaultIfEmpty(now).Max() : LastContact;
            }
        }

        public JObject ToJson() => new JObject
        {
            ["ID"] = Id, ["UID"] = Uid, ["Name"] = Name, ["HubState"] = (int)State, ["IsAssigned"] = false,
            ["LastDataReceived"] = LastData,
            ["PulseSensors"] = new JArray(Sensors.Select(s => s.ToJson(true)))
        };
    }

    static class Pulse
    {
        public static readonly DateTime Epoch = new DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        public static readonly DateTime Started = DateTime.UtcNow;

        /// <summary>The DataFile (or other) setting's file beside the program, or the given argument.</summary>
        public static XElement Load(string[] args, int index, string setting, string fallback) =>
            XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, args.Length > index ? args[index] : ConfigurationManager.AppSettings[setting] ?? fallback)).Root;

        /// <summary>
        /// The hubs of Hubs.xml. A hub with Online="false" was last in contact LastSeenMinutesAgo
        /// before the program started; an online one is in contact now.
        /// </summary>
        public static List<Hub> Hubs(XElement data) => data.Elements("Hub").Select(h =>
        {
            bool online = (bool?)h.Attribute("Online") ?? true;
            var hub = new Hub
            {
                Uid = (string)h.Attribute("UID"), Id = (string)h.Attribute("ID"), Name = (string)h.Attribute("Name"), Online = online,
                LastContact = online ? DateTime.MaxValue : Started.AddMinutes(-((double?)h.Attribute("LastSeenMinutesAgo") ?? 0))
            };
            hub.Sensors = h.Elements("Sensor").Select(s => new Sensor { Hub = hub, Data = s }).ToList();
            return hub;
        }).ToList();

        /// <summary>Serves the operations on 127.0.0.1 at the port of the first argument or the Port setting.</summary>
        public static void Serve(string[] args, string name, string defaultPort, Func<string, JObject, JToken> call)
        {
            int port = int.Parse(args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["Port"] ?? defaultPort);
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine(name + " stand-in on http://127.0.0.1:" + port + "/");
            var settings = new JsonSerializerSettings { DateTimeZoneHandling = DateTimeZoneHandling.Utc };
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ =>
                {
                    string op = context.Request.Url.Segments.Last().Trim('/');
                    int status = 200;
                    string reply;
                    try
                    {
                        string body = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd();
                        var arguments = string.IsNullOrWhiteSpace(body) ? new JObject() : JsonConvert.DeserializeObject<JObject>(body, settings);
                        if (context.Request.HttpMethod != "POST") throw new MissingMethodException();
                        JToken result;
                        lock (call) result = call(op, arguments);
                        reply = (result ?? JValue.CreateNull()).ToString(Formatting.None);
                    }
                    catch (MissingMethodException)
                    {
                        status = 404;
                        reply = "No operation '" + op + "' (operations are POSTs of JSON).";
                    }
                    catch (Exception ex)
                    {
                        status = 500;
                        reply = ex.Message;
                        Console.WriteLine(op + ": " + ex);
                    }
                    byte[] bytes = Encoding.UTF8.GetBytes(reply);
                    try
                    {
                        context.Response.StatusCode = status;
                        context.Response.ContentType = status == 200 ? "application/json; charset=utf-8" : "text/plain; charset=utf-8";
                        context.Response.ContentLength64 = bytes.Length;
                        context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                        context.Response.Close();
                    }
                    catch (Exception) { }
                });
            }
        }
    }
}
