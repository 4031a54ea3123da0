using RENVATEC.Data;

namespace Service.Pulse {
	
	internal class RestPulseSensor : PulseSensor {
		private string id;
		private int status;
		public int Status {
			get {
				return this.status;
			}
			set {
				this.status = value;
			}
		}

		// cast ID back to UID since client SensorState enum != new integer value
		public string ID {
			get {
				return this.id;
			}
			set {
				// Setting ID also sets UID, so both always hold the same value after assignment.
				this.UID = this.id = value;
			}
		}

		// cast back to PulseSensor object
		public PulseSensor copy() {
			return new PulseSensor {
				UID = this.UID,
				CriticalTolerance = this.CriticalTolerance,
				DomainValueHigh = this.DomainValueHigh,
				DomainValueLow = this.DomainValueLow,
				Location = this.Location,
				SensorState = (PulseSensorStates)this.status,
				SensorType = this.SensorType,
				SwingTolerance = this.SwingTolerance,
				WarningTolerance = this.WarningTolerance
			};
		}
		

	}
}
