/*
 * Tests PulseBrokerService over HTTP against an HttpListener on a free loopback port that plays
 * the broker. The listener answers exactly two requests, Connect and then GetSensorStates, and the
 * test checks the paths and JSON bodies sent as well as how the reply is merged into the sensors
 * passed in. A second test covers a port where nothing listens and a broker built disabled.
 */
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Text;
using System.Threading.Tasks;
using RENVATEC.Data;
using Service.Pulse;
using Xunit;

namespace RENVATECSpaControllers.Tests
{
    public class PulseBrokerServiceTests
    {
        private static int FreePort()
        {
            // Port 0 lets the system choose a free port; its number is read and the listener
            // stopped so the port is free to bind again.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        private static PulseBrokerService Broker(int port, bool enabled = true)
        {
            return new PulseBrokerService { enabled = enabled, bindingType = "http", serverName = "127.0.0.1", portNumber = port.ToString(), siteName = "broker" };
        }

        [Fact]
        public void SensorStatesComeFromTheBrokerAndUnknownSensorsStayAsGiven()
        {
            int port = FreePort();
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/broker/");
            listener.Start();
            var requests = new List<string>();
            Task serve = Task.Run(() =>
            {
                // Two rounds: the first reply, true, answers Connect, and the second answers the
                // sensor state query with one entry, for s1.
                for (int i = 0; i < 2; i++)
                {
                    HttpListenerContext context = listener.GetContext();
                    // Path and body of each request are recorded, so their order and content can
                    // be compared afterwards.
                    requests.Add(context.Request.Url.AbsolutePath + " " + new StreamReader(context.Request.InputStream).ReadToEnd());
                    string reply = i == 0 ? "true" : "[{\"ID\":\"s1\",\"Status\":2,\"SensorType\":\"Crash\"}]";
                    byte[] body = Encoding.UTF8.GetBytes(reply);
                    context.Response.OutputStream.Write(body, 0, body.Length);
                    context.Response.Close();
                }
            });
            try
            {
                PulseBrokerService broker = Broker(port);
                broker.connect();
                var sensors = new List<PulseSensor>
                {
                    new PulseSensor { UID = "s1", ID = "m-s1", Name = "crash", HubUID = "h1", IsSelected = true },
                    new PulseSensor { UID = "s2", ID = "m-s2" }
                };
                IList<PulseSensor> states = broker.GetSensorStates(sensors);
                // Waits up to 5 seconds for the server task to finish both requests, so the
                // request list is complete before it is compared.
                Assert.True(serve.Wait(5000));
                Assert.Equal(new[] { "/broker/Connect {}", "/broker/GetSensorStates {\"sensorIds\":[\"s1\",\"s2\"]}" }, requests);
                // The broker's entry for s1 sets its state and sensor type while its other fields,
                // IsSelected included, keep the values given; s2, absent from the reply, comes
                // back as the same object.
                Assert.Equal((PulseSensorStates)2, states[0].SensorState);
                Assert.Equal(new[] { "s1", "m-s1", "crash", "h1", "Crash" }, new[] { states[0].UID, states[0].ID, states[0].Name, states[0].HubUID, states[0].SensorType });
                Assert.True(states[0].IsSelected);
                Assert.Same(sensors[1], states[1]);
            }
            finally
            {
                // Closed in finally, so the port is released even when an assertion fails.
                listener.Close();
            }
        }

        [Fact]
        public void ABrokerThatDoesNotAnswerIsAnEndpointNotFoundAndADisabledOneRefusesCalls()
        {
            // Nothing listens on a newly found free port, so connecting fails with
            // EndpointNotFoundException.
            Assert.Throws<EndpointNotFoundException>(() => Broker(FreePort()).connect());
            PulseBrokerService disabled = Broker(FreePort(), false);
            // A disabled broker connects without error, but its calls then throw
            // InvalidOperationException.
            disabled.connect();
            Assert.Throws<System.InvalidOperationException>(() => disabled.GetAvailablePulseHubs());
        }
    }
}
