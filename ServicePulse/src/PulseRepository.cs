/*
 * Turns raw setting strings into pulse configuration objects, fills in a sensor's icon and chart
 * range from its type and critical tolerance, and rolls a machine's sensors up into one state per
 * type. Every public method uses the same frame: it builds a header from the reflected class and
 * method names, calls LogEnter, does its work, then calls LogExit and returns. On an exception it
 * calls LogExit and rethrows, so the exit is logged on both paths. The instance keeps no state
 * besides its logger.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

using RENVATEC;
using RENVATEC.Data;
using RENVATEC.Data.Models;

namespace Service.Pulse
{
	public class PulseRepository : RENVATEC.Data.Interfaces.IPulseRepository
	{
		/// <summary>
		/// Created once in the constructor and shared by every method for enter, exit and parse
		/// messages.
		/// </summary>
		private readonly RENVATECLogger logger;

		public PulseRepository()
		{
			logger = new RENVATECLogger();
		}

		/// <summary>
		/// Each interval string is parsed on its own with double.TryParse, which follows the
		/// current culture. A null or unparseable value is logged as an error and replaced by 60
		/// seconds, so one bad value doesn't stop the others being set. For example, "abc", "15"
		/// and "" give 60, 15 and 60. The data server address is copied through unchecked.
		/// </summary>
		public PulseConfig GetPulseConfig(string pulseProcessingInterval, string renvatecWebProcessingInterval,
											string dataServerProcessingInterval, string dataServerAddress)
		{
			// The header falls back to an empty type name when ReflectedType is null, so the
			// format call still gets all its arguments.
			string logHeader = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
												MethodInfo.GetCurrentMethod().ReflectedType != null ? MethodInfo.GetCurrentMethod().ReflectedType.FullName : string.Empty,
												MethodInfo.GetCurrentMethod().Name);

			try
			{
				logger.LogEnter(logHeader);

				var pulseConfig = new PulseConfig();
				double pulseInterval;
				if (!double.TryParse(pulseProcessingInterval, out pulseInterval))
				{
					logger.LogError("PulseRepository - Unable to convert PulseProcessingInterval to Double: " + pulseProcessingInterval, null);
					pulseConfig.PulseProcessingIntervalInSeconds = 60;
				}
				else { pulseConfig.PulseProcessingIntervalInSeconds = pulseInterval; }
				
				double webInterval;
				if (!double.TryParse(renvatecWebProcessingInterval, out webInterval))
				{
					logger.LogError("PulseRepository - Unable to convert RENVATECWebProcessingInterval to Double: " + renvatecWebProcessingInterval, null);
					pulseConfig.RENVATECWebProcessingIntervalInSeconds = 60;
				}
				else { pulseConfig.RENVATECWebProcessingIntervalInSeconds = webInterval; }
				
				double dsInterval;
				if (!double.TryParse(dataServerProcessingInterval, out dsInterval))
				{
					logger.LogError("PulseRepository - Unable to convert DataServerProcessingInterval to Double: " + dataServerProcessingInterval, null);
					pulseConfig.DataServerProcessingIntervalInSeconds = 60;
				}
				else { pulseConfig.DataServerProcessingIntervalInSeconds = dsInterval; }

												
				pulseConfig.DataServerAddress = dataServerAddress;

				logger.LogExit(logHeader);
				return pulseConfig;
			}
			catch (Exception)
			{
				// Only the exit is logged here, and the exception is rethrown unchanged, so
				// callers see the original failure.
				logger.LogExit(logHeader);
				throw;
			}
		}

		/// <summary>
		/// Update current sensor settings with new settings defaults from settings service.
		/// </summary>
		///
		/// <param name="currentSensor">Current PulseSensor</param>
		/// <param name="sensorSettings">Settings updated in settings service.</param>
		/// <returns>Updated PulseSensor settings</returns>
		public PulseSensor UpdateSensorSettings(PulseSensor currentSensor, PulseSensorSettings sensorSettings)
		{
			string logHeader = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
												MethodInfo.GetCurrentMethod().ReflectedType != null
													? MethodInfo.GetCurrentMethod().ReflectedType.FullName
													: string.Empty,
											MethodInfo.GetCurrentMethod().Name);

			try
			{
				logger.LogEnter(logHeader);
				
				// Make changes to the machines sensor settings
				currentSensor.SensorType = sensorSettings.SensorType;
				// The sensor passed in is changed in place and the same object is returned. The
				// tolerances are copied before the switch because the range below reads the new
				// CriticalTolerance.
				currentSensor.Name = sensorSettings.Name;
				currentSensor.SwingTolerance = sensorSettings.SwingTolerance;
				currentSensor.CriticalTolerance = sensorSettings.CriticalTolerance;
				currentSensor.WarningTolerance = sensorSettings.WarningTolerance;
                
                // Matching is exact and case-sensitive. For Crash, Vibration, Temperature,
                // Pressure and Light, CriticalTolerance must be non-null, and a missing HighValue
                // or LowValue gives a bound of 0.
                switch (currentSensor.SensorType)
				{
					case "Crash":
						currentSensor.SensorIcon = "icon-crash_detection";
						currentSensor.DomainValueLow = 0;
						// Adding 0.09 and rounding to one decimal, with Math.Round's default
						// to-even midpoint rule, lifts the bound above the critical line: a
						// critical high of 2.3 gives 2.39, which rounds to 2.4.
						currentSensor.DomainValueHigh = currentSensor.CriticalTolerance.HighValue != null ? Math.Round(currentSensor.CriticalTolerance.HighValue.Value + 0.09, 1) : 0;
						break;
					case "Vibration":
						currentSensor.SensorIcon = "icon-vibration";
						currentSensor.DomainValueLow = 0;
						// With the smaller 0.009 offset, a critical high of 0.5 gives 0.509 and
						// stays 0.5, while 0.46 gives 0.469 and rounds to 0.5.
						currentSensor.DomainValueHigh = currentSensor.CriticalTolerance.HighValue != null ? Math.Round(currentSensor.CriticalTolerance.HighValue.Value + 0.009, 1) : 0;
						break;
					case "Temperature":
						currentSensor.SensorIcon = "icon-temperature";
						// The low bound steps down by 9, divides by 10, rounds half away from zero
						// and multiplies back, giving a multiple of ten. A critical low of 20
						// gives 1.1, then 1, then 10; a low of -5 gives -1.4, then -1, then -10.
						currentSensor.DomainValueLow = currentSensor.CriticalTolerance.LowValue != null ? Math.Round((currentSensor.CriticalTolerance.LowValue.Value-9) / 10, MidpointRounding.AwayFromZero) * 10 : 0;
						// The high bound uses +9 the same way: 80 gives 8.9, then 9, then 90. A
						// high of 86 gives 9.5, which rounds away from zero to 10, so the bound is
						// 100.
						currentSensor.DomainValueHigh = currentSensor.CriticalTolerance.HighValue != null ? Math.Round((currentSensor.CriticalTolerance.HighValue.Value+9) / 10, MidpointRounding.AwayFromZero) * 10 : 0;
						break;
					case "Humidity":
						currentSensor.SensorIcon = "icon-humidity";
						currentSensor.DomainValueLow = 0;
						// Humidity always spans 0 to 100, whatever its tolerances.
						currentSensor.DomainValueHigh = 100;
						break;
					case "Pressure":
						currentSensor.SensorIcon = "icon-pressure";
						currentSensor.DomainValueLow = 0;
						// Same +9 rounding as the temperature high bound, which Light below also
						// uses: a critical high of 80 gives 90.
						currentSensor.DomainValueHigh = currentSensor.CriticalTolerance.HighValue != null ? Math.Round((currentSensor.CriticalTolerance.HighValue.Value+9) / 10, MidpointRounding.AwayFromZero) * 10 : 0;
						break;
					case "Light":
						currentSensor.SensorIcon = "icon-light_sensor";
						currentSensor.DomainValueLow = 0;
						currentSensor.DomainValueHigh = currentSensor.CriticalTolerance.HighValue != null ? Math.Round((currentSensor.CriticalTolerance.HighValue.Value + 9) / 10, MidpointRounding.AwayFromZero) * 10 : 0;
						break;
					default:
						// An unrecognised or null type keeps its existing icon and gets a 0 to 1
						// range.
						currentSensor.DomainValueLow = 0;
						currentSensor.DomainValueHigh = 1;
						break;
				}

				logger.LogExit(logHeader);
				return currentSensor;
			}
			catch (Exception)
			{
				logger.LogExit(logHeader);
				throw;
			}
		}

		/// <summary>
		/// Summarize the current sensor state for each sensor type. Return a comprehensive object of 
		/// PulseTypeStates that contains the sensor state for each sensor type.
		/// </summary>
		///
		/// <param name="sensorsList">List of current sensor states for a machine.</param>
		/// <returns>PulseTypeStates object summarizing the current sensor states by type for a machine.</returns>
		public PulseTypeStates GetMachineSensorStates(IList<PulseSensor> sensorsList)
		{
			string logHeader = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
												MethodInfo.GetCurrentMethod().ReflectedType != null
													? MethodInfo.GetCurrentMethod().ReflectedType.FullName
													: string.Empty,
											MethodInfo.GetCurrentMethod().Name);

			try
			{
				logger.LogEnter(logHeader);

				//get all unique sensor types.
				// Loop trough the unique sensor types and find out the list of unqiue states
				List<string> distinctSensorTypes = sensorsList.Select(o => o.SensorType).Distinct().ToList();
				// An empty list throws here before any type is summarized; the machine-level state
				// is taken from the sensor with the lowest state, as for each type below.
				PulseSensor machineSensor = sensorsList.OrderBy(i => i.SensorState).First();
				// The machine-level fields are set first. The per-type fields are filled only for
				// types found in the list, so types with no sensors keep whatever PulseTypeStates
				// starts with.
				PulseTypeStates machinePulseStates = new PulseTypeStates()
															{
																MachinePulseState = machineSensor.SensorState,
																MachineStateColor = machineSensor.SensorStateColor
															};
				
				foreach (string distinctSensorType in distinctSensorTypes)
				{
					// Sorting ascending by SensorState picks the lowest state of this type.
					// OrderBy is stable, so among equal states the earliest sensor in the list
					// supplies the colour. For example, Temperature sensors with states 2 and 0
					// report state 0 and that sensor's colour.
					PulseSensor item = sensorsList.Where(x => x.SensorType == distinctSensorType).OrderBy(i => i.SensorState).FirstOrDefault();
					if (item != null)
					{
						// Types outside these six names are skipped here, though they still count
						// toward the machine state above.
						switch (distinctSensorType)
						{
							case "Crash":
								machinePulseStates.CrashSensorState = item.SensorState;
								machinePulseStates.CrashStateColor = item.SensorStateColor;
								break;
							case "Vibration":
								machinePulseStates.VibrationSensorState = item.SensorState;
								machinePulseStates.VibrationStateColor = item.SensorStateColor;
								break;
							case "Temperature":
								machinePulseStates.TemperatureSensorState = item.SensorState;
								machinePulseStates.TemperatureStateColor = item.SensorStateColor;
								break;
							case "Humidity":
								machinePulseStates.HumiditySensorState = item.SensorState;
								machinePulseStates.HumidityStateColor = item.SensorStateColor;
								break;
							case "Pressure":
								machinePulseStates.PressureSensorState = item.SensorState;
								machinePulseStates.PressureStateColor = item.SensorStateColor;
								break;
							case "Light":
								machinePulseStates.LightSensorState = item.SensorState;
								machinePulseStates.LightStateColor = item.SensorStateColor;
								break;
						}
					}
				}

				logger.LogExit(logHeader);
				return machinePulseStates;
			}
			catch (Exception)
			{
				logger.LogExit(logHeader);
				throw;
			}
		}

		/// <summary>
		/// The interval is parsed with int.TryParse. A null or unparseable value, such as "15.5",
		/// is logged at info level rather than as an error and replaced by 30.
		/// </summary>
		public PulseDashboardConfig GetPulseDashboardConfig(string pulseDashboardRefreshEnabled, string pulseDashboardRefreshInterval)
		{
			string logHeader = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
				MethodInfo.GetCurrentMethod().ReflectedType != null ? MethodInfo.GetCurrentMethod().ReflectedType.FullName : string.Empty,
				MethodInfo.GetCurrentMethod().Name);

			try
			{
				logger.LogEnter(logHeader);

				var pulseDashboardConfig = new PulseDashboardConfig();

				int refreshInterval;
				if (!int.TryParse(pulseDashboardRefreshInterval, out refreshInterval))
				{
					logger.LogInfo("PulseRepository - Unable to convert PulseDashboardRefreshInterval to Integer: " + pulseDashboardRefreshInterval);
					pulseDashboardConfig.RefreshInterval = 30;//default
				}
				else { pulseDashboardConfig.RefreshInterval = refreshInterval; }

				// The flag is true only for the exact lowercase string "true", so "True" or "1"
				// give false. A null string throws here, and the catch below rethrows it after
				// logging the exit.
				pulseDashboardConfig.RefreshEnabled = pulseDashboardRefreshEnabled.Equals("true") ? true : false;
				
				logger.LogExit(logHeader);
				return pulseDashboardConfig;
			}
			catch (Exception)
			{
				logger.LogExit(logHeader);
				throw;
			}
		}
	}
}
