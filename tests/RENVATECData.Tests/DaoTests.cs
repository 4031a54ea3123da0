using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using RENVATEC.Data;
using Xunit;

namespace RENVATECData.Tests
{
    /// <summary>
    /// Starts the SPF server stand-in (stubs/SPFServer) in this process on a free port, seeded
    /// from its SeedData.xml.
    /// </summary>
    public class StandInServer
    {
        public string Host { get; }

        public StandInServer()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            string folder = AppDomain.CurrentDomain.BaseDirectory;
            // Program and its Main are not public, so Main is found with NonPublic | Static and
            // called through reflection.
            MethodInfo main = Assembly.LoadFrom(Path.Combine(folder, "SPFServer.exe"))
                .GetType("SPFServerStandIn.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
            var args = new[] { port.ToString(), Path.Combine(folder, "SeedData.xml") };
            // Main never returns from its accept loop, so it runs on its own thread; IsBackground
            // lets the test process exit without stopping it.
            new Thread(() => main.Invoke(null, new object[] { args })) { IsBackground = true }.Start();
            Host = "127.0.0.1:" + port;
            // Polls up to 100 times, 100 ms apart (about ten seconds), until a TCP connection
            // succeeds, meaning the HttpListener is up. The first successful connect returns from
            // the constructor.
            for (int i = 0; i < 100; i++)
            {
                try { using (new TcpClient("127.0.0.1", port)) return; }
                catch (SocketException) { Thread.Sleep(100); }
            }
        }

        /// <summary>
        /// A new DAO per call, so each login gets its own session; the ANumberSaved... test uses
        /// this to read through a second DAO.
        /// </summary>
        public RENVATECDao Login(string user, string password)
        {
            var dao = new RENVATECDao();
            dao.InitConfiguration(Host, "SPFServer", Path.GetTempPath(), "0", Path.GetTempPath());
            dao.Login(user, password, Host, "SPFServer", "tests", RENVATECClient.RENVATECWeb, "en");
            return dao;
        }
    }

    public class DaoTests : IClassFixture<StandInServer>
    {
        private readonly StandInServer server;

        public DaoTests(StandInServer server)
        {
            this.server = server;
        }

        [Fact]
        public void LogInAndOut()
        {
            RENVATECDao dao = server.Login("admin", "admin");
            Assert.Equal("admin", dao.GetCurrentUser().Name);
            dao.Logout();
            Assert.Null(dao.GetCurrentUser());
        }

        [Fact]
        public void AWrongPasswordIsRefused()
        {
            // This DAO is never given InitConfiguration; the test expects Login to fail on the
            // password with the resource's message.
            var dao = new RENVATECDao();
            var e = Assert.Throws<SmartQualityException>(() => dao.Login("admin", "wrong", server.Host, "SPFServer", "tests", RENVATECClient.RENVATECWeb, "en"));
            Assert.Equal(RENVATECStrings.Properties.Resources.Client_InvalidUserOrPsd, e.Message);
        }

        [Fact]
        public void AFactoryIsReadWithItsMachines()
        {
            RENVATECDao dao = server.Login("admin", "admin");
            dao.SetCurrentFactory("Factory A");
            RENVATECFactory factory = dao.RefreshFactoryData(null, false);
            // Assert.Equal on sequences compares element by element, so the machines must come
            // back in exactly this order.
            Assert.Equal(new[] { "CMM-01", "CMM-02", "CMM-03", "Gauge-01" }, factory.RENVATECMachines.Select(m => m.Name));
            // A machine's data is read again by its name in the factory's tree, with its programs.
            string uid = factory.RENVATECMachines.Single(m => m.Name == "CMM-02").UID;
            Assert.Equal("Shaft check", dao.GetMachineData(uid).RENVATECPrograms.Single().Name);
        }

        [Fact]
        public void AMachineStatusIsSetAndReadBack()
        {
            RENVATECDao dao = server.Login("admin", "admin");
            dao.SetCurrentFactory("Factory A");
            // Each test changes a different machine (Gauge-01 here, CMM-03 below), so changes left
            // in the shared store do not disturb the other tests.
            RENVATECMachine machine = dao.RefreshFactoryData(null, false).RENVATECMachines.Single(m => m.Name == "Gauge-01");
            var login = new RENVATECLinkedIn { Name = "Gauge-01 login", RENVATECMachine = machine, RENVATECLinkedInMPState = RENVATECMachineStates.Execute };
            dao.Save(login);
            dao.RefreshFactoryData(null, true);
            // The assertion reads through the machine object taken before the refresh, so it holds
            // only if the refresh with true updates that object in place.
            Assert.Equal(RENVATECMachineStates.Execute, machine.RENVATECLinkedIns.Single().RENVATECLinkedInMPState);

            login.RENVATECLinkedInMPState = RENVATECMachineStates.Error;
            dao.Update(login);
            // GetLinkedIn reads the login again by UID, so the updated state comes from the server
            // rather than from the local object.
            Assert.Equal(RENVATECMachineStates.Error, dao.GetLinkedIn(login.UID).RENVATECLinkedInMPState);

            // When the login ends the machine is marked as gone from a login to powered down.
            dao.Delete(login);
            dao.RefreshFactoryData(null, true);
            Assert.Empty(machine.RENVATECLinkedIns);
            Assert.True(machine.FromLinkedInToPowerDown);
        }

        [Fact]
        public void ANumberSavedWhereTheDecimalSeparatorIsACommaReadsBackTheSame()
        {
            RENVATECDao dao = server.Login("admin", "admin");
            dao.SetCurrentFactory("Factory A");
            RENVATECMachine machine = dao.RefreshFactoryData(null, false).RENVATECMachines.Single(m => m.Name == "CMM-03");
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            // In de-DE 7.5 is written "7,5", so the value sent to the server must not depend on
            // the thread's culture for this test to pass.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                machine.RENVATECMachineStandardTime = 7.5;
                dao.Update(machine);
            }
            finally
            {
                // Restored in finally so later tests on this thread run under the original culture
                // even if Update throws.
                Thread.CurrentThread.CurrentCulture = culture;
            }
            // A second login reads through a fresh DAO, so the value comes from the server and not
            // from the machine object changed above.
            RENVATECDao reader = server.Login("admin", "admin");
            reader.SetCurrentFactory("Factory A");
            Assert.Equal(7.5, reader.RefreshFactoryData(null, false).RENVATECMachines.Single(m => m.UID == machine.UID).RENVATECMachineStandardTime);
        }
    }
}
