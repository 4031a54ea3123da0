// Stand-in for the Q-DAS web service: an HttpListener program on 127.0.0.1 answering SOAP 1.1
// (document/literal, as the WCF client of contract IQdas_Web_Service sends it over
// basicHttpBinding) under any path, and GET <dir>/main.html (a page listing the parts). Every
// reply is computed from the parts, characteristics and values of its data file (see Service.cs).
// Start: mono QDASServer.exe [port [data file]]; defaults from QDASServer.exe.config (Port, DataFile).
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Linq;

namespace QDASServerStandIn
{
    static class Program
    {
        const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        internal const string ContractNs = "urn:Qdas_Web_ServiceIntf-IQdas_Web_Service";

        static Service service;

        static void Main(string[] args)
        {
            int port = int.Parse(args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["Port"] ?? "8092");
            string data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, args.Length > 1 ? args[1] : ConfigurationManager.AppSettings["DataFile"] ?? "QDASData.xml");
            service = new Service(XDocument.Load(data).Root);
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("Q-DAS web service stand-in on http://127.0.0.1:" + port + "/ (" + service.Parts.Count + " parts from " + data + ")");
            while (true)
            {
                var context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Serve(context));
            }
        }

        static void Serve(HttpListenerContext context)
        {
            var req = context.Request;
            try
            {
                if (req.HttpMethod == "POST")
                    Soap(context);
                else if (req.Url.AbsolutePath.EndsWith("/main.html", StringComparison.OrdinalIgnoreCase))
                    Send(context.Response, 200, "text/html; charset=utf-8", Encoding.UTF8.GetBytes(service.PartsPage()));
                else
                    Send(context.Response, 404, "text/plain", Encoding.UTF8.GetBytes("Not found: " + req.Url.AbsolutePath));
            }
            catch (Exception ex)
            {
                Console.WriteLine(req.HttpMethod + " " + req.Url + ": " + ex);
                try { Send(context.Response, 500, "text/plain", Encoding.UTF8.GetBytes(ex.Message)); } catch (Exception) { }
            }
        }

        /// <summary>
        /// The body's element names the operation and holds its arguments as child elements (read by
        /// local name). The reply is {operation}Response in the contract's namespace holding
        /// {operation}Result and the out arguments in that namespace; a message-contract operation
        /// (WebConnectExt) holds Result and its members unqualified. Errors go back as a SOAP fault.
        /// </summary>
        static void Soap(HttpListenerContext context)
        {
            XNamespace soap = SoapNs;
            XElement body;
            int status = 200;
            try
            {
                XElement call = XDocument.Load(context.Request.InputStream).Root.Element(soap + "Body").Elements().First();
                string op = call.Name.LocalName;
                var args = call.Elements().ToDictionary(e => e.Name.LocalName, e => e.Value);
                var outs = new List<KeyValuePair<string, object>>();
                int result;
                lock (service) result = service.Call(op, args, outs);
                bool messageContract = op == "WebConnectExt";
                XNamespace ns = messageContract ? XNamespace.None : (XNamespace)ContractNs;
                body = new XElement((XNamespace)ContractNs + (op + "Response"),
                    new XElement(ns + (messageContract ? "Result" : op + "Result"), result),
                    outs.Select(o => new XElement(ns + o.Key, o.Value)));
            }
            catch (Exception ex)
            {
                status = 500;
                body = new XElement(soap + "Fault", new XElement("faultcode", "soap:Client"), new XElement("faultstring", ex.Message));
            }
            var envelope = new XElement(soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", SoapNs), new XElement(soap + "Body", body));
            var bytes = new MemoryStream();
            using (var writer = XmlWriter.Create(bytes, new XmlWriterSettings { Encoding = new UTF8Encoding(false) })) envelope.Save(writer);
            Send(context.Response, status, "text/xml; charset=utf-8", bytes.ToArray());
        }

        static void Send(HttpListenerResponse resp, int status, string type, byte[] body)
        {
            resp.StatusCode = status;
            resp.ContentType = type;
            resp.ContentLength64 = body.Length;
            resp.OutputStream.Write(body, 0, body.Length);
            resp.Close();
        }
    }
}
