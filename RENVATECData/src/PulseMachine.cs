/*
 * Models a machine with its display and picture data, its factory by UID, its hubs and sensors,
 * and a summary of sensor states per type.
 */
using System.Collections.Generic;

namespace RENVATEC.Data {
    public class PulseMachine {
        public string UID { get; set; }
        public string Name { get; set; }
        public string RENVATECMachineType { get; set; }
        public double RENVATECMachineStandardTime { get; set; }

        public string RENVATECMachinePictureFile { get; set; }
        public bool RENVATECFilePictureChanged { get; set; }
        public string RENVATECFilePictureURL { get; set; }
        public string RENVATECFilePictureSmallURL { get; set; }

        public string RENVATECFactoryUID { get; set; }

        public bool HasPulseData { get; set; }

        public virtual IList<PulseHub> PulseHubs { get; set; }
        public virtual PulseTypeStates PulseTypeStates { get; set; }
        public virtual IList<PulseSensor> PulseSensors { get; set; }
        
        public PulseMachine() {
            Initialize();
        }
        /// <summary>
        /// Creating both lists and the state summary here means a new machine starts with no hubs
        /// or sensors. The PulseTypeStates constructor also sets every state to Disconnected and
        /// every color to #777777.
        /// </summary>
        private void Initialize() {
            PulseHubs = new List<PulseHub>();
            PulseSensors = new List<PulseSensor>();
            PulseTypeStates = new PulseTypeStates();
        }
    }
}
