/*
 * Implements the service interface by handing each call straight to the injected repository and
 * returning its result unchanged, with no logging or checks of its own.
 */
using RENVATEC.Data;
using RENVATEC.Data.Interfaces;
using RENVATEC.Data.Models;
using RENVATEC.Service.Interfaces;
using System.Collections.Generic;


namespace Service.Pulse
{
	public class PulseService : IPulseService
	{
		/// <summary>
		/// Supplied by the caller and kept for the service's lifetime. A null repository isn't
		/// rejected here and fails on the first call.
		/// </summary>
		private readonly IPulseRepository pulseRepository;

		public PulseService(IPulseRepository pulseRepository)
		{
			this.pulseRepository = pulseRepository;
		}

		public PulseConfig GetPulseConfig(string pulseProcessingInterval, string renvatecWebProcessingInterval, 
											string dataServerProcessingInterval, string dataServerName, string dataServerSiteName)
		{
			// dataServerName is passed on as the repository's dataServerAddress argument.
			return pulseRepository.GetPulseConfig(pulseProcessingInterval, renvatecWebProcessingInterval, dataServerProcessingInterval, dataServerName);
		}

		public PulseSensor UpdateSensorSettings(PulseSensor currentSensor, PulseSensorSettings sensorSettings)
		{
			return pulseRepository.UpdateSensorSettings(currentSensor, sensorSettings);
		}

		public PulseTypeStates GetMachineSensorStates(IList<PulseSensor> sensorsList)
		{
			return pulseRepository.GetMachineSensorStates(sensorsList);
		}

		public PulseDashboardConfig GetPulseDashboardConfig(string pulseDashboardRefreshEnabled, string pulseDashboardRefreshInterval)
		{
			return pulseRepository.GetPulseDashboardConfig(pulseDashboardRefreshEnabled, pulseDashboardRefreshInterval);
		}
	}
}
