/*
 * Models a factory by its identifiers and the machines that belong to it.
 */
using System.Collections.Generic;

namespace RENVATEC.Data {

    public class PulseFactory {

        public string UID { get; set; }
        public string Name { get; set; }

        /// <summary>
        /// list with all machines of a factory
        /// </summary>
        public virtual IList<PulseMachine> PulseMachines { get; set; }

        public PulseFactory() {
            Initialize();
        }
        private void Initialize() {
            // The list starts empty rather than null, so machines can be added at once.
            PulseMachines = new List<PulseMachine>();
        }
    }

}
