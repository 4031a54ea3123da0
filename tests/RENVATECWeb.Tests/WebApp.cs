using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using Newtonsoft.Json.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RENVATECWeb.Tests
{
    /// <summary>
    /// The web application with its stand-ins, started by scripts/start.sh for the tests of the
    /// collection and stopped by scripts/stop.sh after them; Web.config, which WriteConfig
    /// changes, is put back as it was.
    /// </summary>
    public class WebApp : IDisposable
    {
        public static readonly string Root = FindRoot();
        public readonly string RunDir = Path.Combine(Path.GetTempPath(), "renvatec-web");
        public readonly Uri Address;
        private readonly string webConfig = Path.Combine(Root, "RENVATECSpaControllers", "src", "Web.config");
        private readonly string webConfigText;

        public WebApp()
        {
            webConfigText = File.ReadAllText(webConfig);
            Dictionary<string, string> ports = File.ReadAllLines(Path.Combine(Root, "scripts", "ports.env"))
                .Where(l => l.Contains("=") && !l.StartsWith("#")).ToDictionary(l => l.Split('=')[0], l => l.Split('=')[1].Trim());
            Address = new Uri("http://127.0.0.1:" + ports["WEB_PORT"] + "/");
            if (Script("start.sh") != 0)
            {
                throw new InvalidOperationException("scripts/start.sh failed; see " + RunDir);
            }
        }

        /// <summary>What a stand-in (SPFServer, QDASServer, DataServer, PulseBroker) has written to its console.</summary>
        public string StandInLog(string name) => File.ReadAllText(Path.Combine(RunDir, name + ".log"));

        public void Dispose()
        {
            Script("stop.sh");
            if (File.ReadAllText(webConfig) != webConfigText)
            {
                File.WriteAllText(webConfig, webConfigText);
            }
        }

        private int Script(string name)
        {
            var start = new ProcessStartInfo("bash", Path.Combine(Root, "scripts", name)) { UseShellExecute = false };
            start.EnvironmentVariables["RUN_DIR"] = RunDir;
            using (Process process = Process.Start(start))
            {
                process.WaitForExit();
                return process.ExitCode;
            }
        }

        private static string FindRoot()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!File.Exists(Path.Combine(dir.FullName, "scripts", "start.sh")))
            {
                dir = dir.Parent;
            }
            return dir.FullName;
        }
    }

    [CollectionDefinition("web")]
    public class WebCollection : ICollectionFixture<WebApp>
    {
    }

    /// <summary>
    /// One browser of the web application: it keeps its cookies, so its calls share an ASP.NET session.
    /// </summary>
    public class Browser
    {
        private readonly HttpClient http;

        public Browser(WebApp app)
        {
            http = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = app.Address };
        }

        /// <summary>GET (or POST, with a body) of a path such as "api/Breeze/GetSessionState".</summary>
        public HttpResponseMessage Send(string path, HttpContent postBody = null)
        {
            return (postBody == null ? http.GetAsync(path) : http.PostAsync(path, postBody)).Result;
        }

        /// <summary>The body of a response as text.</summary>
        public static string Text(HttpResponseMessage response) => response.Content.ReadAsStringAsync().Result;

        /// <summary>A Breeze action by GET with query arguments; its JSON answer, or an exception for an error status.</summary>
        public JToken Get(string action, params (string Name, object Value)[] arguments)
        {
            string query = string.Join("&", arguments.Select(a => a.Name + "=" + Uri.EscapeDataString(Convert.ToString(a.Value))));
            return Json(Send("api/Breeze/" + action + (query.Length > 0 ? "?" + query : "")));
        }

        /// <summary>A Breeze action by POST of a JSON body.</summary>
        public JToken Post(string action, JToken body)
        {
            return Json(Send("api/Breeze/" + action, new StringContent(body.ToString(), Encoding.UTF8, "application/json")));
        }

        public JToken Login(string userName = "admin", string password = "admin", string languageName = "en")
        {
            return Get("Login", ("userName", userName), ("password", password), ("isDomainAccount", false), ("languageName", languageName));
        }

        private static JToken Json(HttpResponseMessage response)
        {
            string text = Text(response);
            if (!response.IsSuccessStatusCode)
            {
                throw new HttpRequestException((int)response.StatusCode + " " + text);
            }
            return text.Length == 0 ? null : JToken.Parse(text);
        }
    }
}
