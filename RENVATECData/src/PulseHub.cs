/*
 * Describes a hub that groups sensors, records its machine by UID, and tracks its state and when
 * data last arrived.
 */
using System;
using System.Collections.Generic;

namespace RENVATEC.Data {

    public class PulseHub {

        public string ID { get; set; }
        public string UID { get; set; }
        public string Name { get; set; }

        /// <summary>
        /// This list is not created in the constructor, so it stays null until a caller assigns it.
        /// </summary>
        public IList<PulseSensor> PulseSensors { get; set; }
        public string MachineUID { get; set; }
        public PulseSensorStates HubState { get; set; }
        public bool IsAssigned { get; set; }

        /// <summary>
        /// last date measurements where received
        /// </summary>
        public DateTime LastDataReceived { get; set; }
        
        public PulseHub() {
            Initialize();
        }
        private void Initialize() {
            HubState = PulseSensorStates.Ok;
            IsAssigned = false;
        }
    }
}
