// Stand-in for the SPF server: an HttpListener program on 127.0.0.1 serving, under any virtual
// directory, <dir>/ServerRequest.asmx (SOAP 1.1 ProcessRequest), <dir>/ping.html,
// <dir>/SPF/Utilities/Upload.aspx (HEAD, then a multipart POST with a SessionID header),
// <dir>/RENVATECUpload.aspx (pictures), <dir>/Files/<OBID>/<name> (the download addresses that
// PrepareFilesForDownload and the uploads hand out) and <dir>/Icons/<name>.gif (a blank image).
// Start: mono SPFServer.exe [port [data file]]; defaults from SPFServer.exe.config (Port, DataFile).
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Security;
using System.Text;
using System.Threading;
using System.Xml;

namespace SPFServerStandIn
{
    static class Program
    {
        const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/", ServerNs = "http://localhost/SPF40Server/";

        /// <summary>A 1x1 transparent GIF.</summary>
        static readonly byte[] BlankGif = Convert.FromBase64String("R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAIBRAA7");

        static Store store;

        static void Main(string[] args)
        {
            int port = int.Parse(args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["Port"] ?? "8091");
            string data = args.Length > 1 ? args[1] : ConfigurationManager.AppSettings["DataFile"] ?? "SeedData.xml";
            data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, data);
            store = Store.Load(data);
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("SPF server stand-in on http://127.0.0.1:" + port + "/ (" + store.All.Count + " objects from " + data + ")");
            while (true)
            {
                var context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Serve(context));
            }
        }

        static void Serve(HttpListenerContext context)
        {
            var req = context.Request;
            var resp = context.Response;
            string path = Uri.UnescapeDataString(req.Url.AbsolutePath);
            string lower = path.ToLowerInvariant();
            try
            {
                if (lower.EndsWith("/serverrequest.asmx") && req.HttpMethod == "POST")
                    Soap(context, BaseUrl(req, path));
                else if (lower.EndsWith("/ping.html"))
                    Send(resp, 200, "text/html", Encoding.UTF8.GetBytes("<html><body>SPF server stand-in</body></html>"));
                else if (lower.EndsWith("upload.aspx"))
                    Upload(context, BaseUrl(req, path), lower.EndsWith("/renvatecupload.aspx"));
                else if (lower.Contains("/files/"))
                    Download(resp, path.Substring(lower.LastIndexOf("/files/") + 7).Split('/'));
                else if (lower.Contains("/icons/") && lower.EndsWith(".gif"))
                    Send(resp, 200, "image/gif", BlankGif);
                else
                    Send(resp, 404, "text/plain", Encoding.UTF8.GetBytes("Not found: " + path));
            }
            catch (Exception ex)
            {
                Console.WriteLine(req.HttpMethod + " " + path + ": " + ex);
                try { Send(resp, 500, "text/plain", Encoding.UTF8.GetBytes(ex.Message)); } catch (Exception) { }
            }
        }

        /// <summary>The server's address up to the virtual directory: "http://host:port/dir/".</summary>
        static string BaseUrl(HttpListenerRequest req, string path)
        {
            int cut = path.ToLowerInvariant().LastIndexOf("/spf/utilities/", StringComparison.Ordinal);
            return req.Url.GetLeftPart(UriPartial.Authority) + path.Substring(0, (cut < 0 ? path.LastIndexOf('/') : cut) + 1);
        }

        static void Send(HttpListenerResponse resp, int status, string type, byte[] body)
        {
            resp.StatusCode = status;
            resp.ContentType = type;
            resp.ContentLength64 = body.Length;
            resp.OutputStream.Write(body, 0, body.Length);
            resp.Close();
        }

        /// <summary>
        /// SOAP 1.1 document/literal: the body's ProcessRequest/request holds the Query element;
        /// the reply goes back in ProcessRequestResponse/ProcessRequestResult as a Reply element in no
        /// namespace. Errors go back as a fault whose detail holds the server's Exception element.
        /// </summary>
        static void Soap(HttpListenerContext context, string baseUrl)
        {
            XmlElement call = null;
            var doc = new XmlDocument();
            var env = doc.AppendChild(doc.CreateElement("soap", "Envelope", SoapNs));
            var soapBody = env.AppendChild(doc.CreateElement("soap", "Body", SoapNs));
            int status = 200;
            try
            {
                var envelope = new XmlDocument();
                envelope.Load(context.Request.InputStream);
                var body = envelope.DocumentElement?.ChildNodes.OfType<XmlElement>().FirstOrDefault(e => e.LocalName == "Body");
                call = body?.ChildNodes.OfType<XmlElement>().FirstOrDefault();
                if (call?.LocalName != "ProcessRequest") throw new SpfFault(6100, "The server has no operation '" + call?.LocalName + "'.");
                var query = call.SelectSingleNode("*[local-name()='request']/*") as XmlElement;
                XmlElement reply;
                lock (store.Lock) reply = Methods.Process(store, query, baseUrl);
                var result = soapBody.AppendChild(doc.CreateElement("ProcessRequestResponse", ServerNs)).AppendChild(doc.CreateElement("ProcessRequestResult", ServerNs));
                result.AppendChild(doc.ImportNode(reply, true));
            }
            catch (Exception ex)
            {
                status = 500;
                var fault = soapBody.AppendChild(doc.CreateElement("soap", "Fault", SoapNs));
                fault.AppendChild(doc.CreateElement("faultcode")).InnerText = "soap:Server";
                fault.AppendChild(doc.CreateElement("faultstring")).InnerText = ex.Message;
                var c = new Ctx { Doc = doc, Method = call?.SelectSingleNode(".//Method")?.InnerText };
                fault.AppendChild(doc.CreateElement("detail")).AppendChild(c.ExceptionNode("Exception", (ex as SpfFault)?.Number ?? 6000, ex.Message));
                if (!(ex is SpfFault)) Console.WriteLine(ex);
            }
            var bytes = new MemoryStream();
            using (var writer = XmlWriter.Create(bytes, new XmlWriterSettings { Encoding = new UTF8Encoding(false) })) doc.Save(writer);
            Send(context.Response, status, "text/xml; charset=utf-8", bytes.ToArray());
        }

        /// <summary>
        /// HEAD answers at once (the client's pre-authentication). POST carries one multipart part
        /// "file": at Upload.aspx a file in 011's compressed format from a session (SessionID
        /// header); at RENVATECUpload.aspx a picture named by the GUIDPictureFile header, replacing
        /// the one GUIDPictureFileToDelete names. Files are kept under their names until a file
        /// object of that SPFLocalFileName is created, and download from Files/-/name.
        /// </summary>
        static void Upload(HttpListenerContext context, string baseUrl, bool picture)
        {
            var req = context.Request;
            if (req.HttpMethod != "POST") { Send(context.Response, 200, "text/plain", new byte[0]); return; }
            var body = new MemoryStream();
            req.InputStream.CopyTo(body);
            byte[] data = body.ToArray();
            string boundary = "--" + (req.ContentType ?? "").Split(new[] { "boundary=" }, StringSplitOptions.None).Last().Trim('"');
            string text = Encoding.GetEncoding("ISO-8859-1").GetString(data);
            int start = text.IndexOf(boundary, StringComparison.Ordinal), headerEnd = text.IndexOf("\r\n\r\n", Math.Max(start, 0), StringComparison.Ordinal);
            int end = headerEnd < 0 ? -1 : text.IndexOf("\r\n" + boundary, headerEnd, StringComparison.Ordinal);
            string error = null, name = null;
            lock (store.Lock)
            {
                if (!picture && (req.Headers["SessionID"] == null || !store.Sessions.ContainsKey(req.Headers["SessionID"]))) error = "Invalid or expired session.";
                else if (start < 0 || end < 0) error = "The upload is not a multipart form.";
                else
                {
                    string headers = Encoding.UTF8.GetString(data, start, headerEnd - start);
                    int nameAt = headers.IndexOf("filename=\"", StringComparison.Ordinal);
                    name = Path.GetFileName(picture ? req.Headers["GUIDPictureFile"] ?? "" : nameAt < 0 ? "" : headers.Substring(nameAt + 10, headers.IndexOf('"', nameAt + 10) - nameAt - 10));
                    if (name == "") error = "The upload names no file.";
                    else store.Uploads[name] = data.Skip(headerEnd + 4).Take(end - headerEnd - 4).ToArray();
                    if (picture && req.Headers["GUIDPictureFileToDelete"] != null) store.Uploads.Remove(req.Headers["GUIDPictureFileToDelete"]);
                }
            }
            string reply = "<Reply><Success>" + (error == null) + "</Success>" + (error == null
                ? "<FilePath>" + SecurityElement.Escape(baseUrl + "Files/-/" + Uri.EscapeDataString(name)) + "</FilePath>"
                : "<ERROR>" + SecurityElement.Escape(error) + "</ERROR>") + "</Reply>";
            Send(context.Response, 200, "text/xml; charset=utf-8", Encoding.UTF8.GetBytes(reply));
        }

        /// <summary>Files/&lt;OBID&gt;/&lt;name&gt;: the file object's content, else an upload of that name; in 011's compressed format.</summary>
        static void Download(HttpListenerResponse resp, string[] parts)
        {
            byte[] bytes = null;
            lock (store.Lock)
                if (!store.Files.TryGetValue(parts[0], out bytes) && parts.Length > 1) store.Uploads.TryGetValue(parts[1], out bytes);
            if (bytes == null) Send(resp, 404, "text/plain", Encoding.UTF8.GetBytes("No such file."));
            else Send(resp, 200, "application/octet-stream", bytes);
        }
    }
}
