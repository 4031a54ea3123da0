using System;
using System.Collections.Generic;
using System.Linq;
using RENVATEC.Data;
using RENVATEC.Service.Interfaces;

namespace Service.Pulse
{
	/// <summary>
	/// Client of the Pulse broker at {bindingType}://{serverName}:{portNumber}/{siteName}. The broker
	/// reports each sensor as a RestPulseSensor: its ID and its state as a number.
	/// </summary>
	public class PulseBrokerService : IPulseBrokerService
	{
		private JsonServiceClient client;

		public bool enabled { get; set; }
		public string bindingType { get; set; }
		public string serverName { get; set; }
		public string portNumber { get; set; }
		public string siteName { get; set; }

		/// <summary>
		/// Opens the broker at the current settings; while disabled nothing is opened and every call
		/// is refused.
		/// </summary>
		public void connect()
		{
			client = null;
			if (!enabled)
			{
				return;
			}
			var candidate = new JsonServiceClient(bindingType, serverName, portNumber, siteName);
			candidate.Call<bool>("Connect", null);
			client = candidate;
		}

		private JsonServiceClient Client
		{
			get
			{
				if (client == null)
				{
					throw new InvalidOperationException("The Pulse broker service is not enabled or not connected.");
				}
				return client;
			}
		}

		/// <summary>
		/// Returns the sensors with the broker's current state and settings; a sensor the broker does
		/// not know is returned as given (Disconnected unless set otherwise).
		/// </summary>
		public IList<PulseSensor> GetSensorStates(IList<PulseSensor> sensors)
		{
			if (sensors == null || sensors.Count == 0)
			{
				return sensors;
			}
			var states = Client.Call<List<RestPulseSensor>>("GetSensorStates", new { sensorIds = sensors.Select(s => s.UID).ToList() }) ?? new List<RestPulseSensor>();
			IList<PulseSensor> result = new List<PulseSensor>();
			foreach (PulseSensor sensor in sensors)
			{
				RestPulseSensor state = states.FirstOrDefault(s => s.UID == sensor.UID);
				if (state == null)
				{
					result.Add(sensor);
					continue;
				}
				PulseSensor current = state.copy();
				current.ID = sensor.ID;
				current.Name = sensor.Name;
				current.HubUID = sensor.HubUID;
				current.IsSelected = sensor.IsSelected;
				result.Add(current);
			}
			return result;
		}

		public IList<PulseHub> GetAvailablePulseHubs()
		{
			return Client.Call<List<PulseHub>>("GetAvailablePulseHubs", null);
		}

		public IList<RENVATECStatus> GetPulseBrokerStatusMessages()
		{
			return Client.Call<List<RENVATECStatus>>("GetPulseBrokerStatusMessages", null);
		}
	}
}
