using System;
using System.IO;
using System.Net;
using System.ServiceModel;
using System.Text;
using Newtonsoft.Json;

namespace Service.Pulse
{
	/// <summary>
	/// Calls a service that speaks JSON over HTTP, as the Pulse broker and the DataServer do: each
	/// operation is a POST to {base address}/{operation name} whose body is one JSON object holding
	/// the named arguments, and whose reply is the JSON of the result. A server that cannot be
	/// reached is reported as an EndpointNotFoundException, and an error reply as an exception
	/// carrying the text the server sent.
	/// </summary>
	public class JsonServiceClient
	{
		public JsonServiceClient(string bindingType, string serverName, string portNumber, string siteName)
		{
			string scheme = string.IsNullOrEmpty(bindingType) ? "http" : bindingType.ToLowerInvariant();
			string host = string.IsNullOrEmpty(portNumber) ? serverName : serverName + ":" + portNumber;
			BaseAddress = scheme + "://" + host + "/" + (siteName ?? string.Empty).Trim('/');
		}

		public string BaseAddress { get; private set; }

		public T Call<T>(string operation, object arguments)
		{
			var request = (HttpWebRequest)WebRequest.Create(BaseAddress.TrimEnd('/') + "/" + operation);
			request.Method = "POST";
			request.ContentType = "application/json; charset=utf-8";
			request.Timeout = 30000;
			byte[] body = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(arguments ?? new object()));
			try
			{
				using (Stream requestStream = request.GetRequestStream())
				{
					requestStream.Write(body, 0, body.Length);
				}
				using (WebResponse response = request.GetResponse())
				using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
				{
					return JsonConvert.DeserializeObject<T>(reader.ReadToEnd());
				}
			}
			catch (WebException ex) when (ex.Response == null)
			{
				throw new EndpointNotFoundException("No service answers at " + request.RequestUri + ": " + ex.Message, ex);
			}
			catch (WebException ex)
			{
				using (var reader = new StreamReader(ex.Response.GetResponseStream(), Encoding.UTF8))
				{
					throw new InvalidOperationException(operation + ": " + reader.ReadToEnd(), ex);
				}
			}
		}
	}
}
