/*
 * Holds fixed lists of integer event type ids, one list per event category. The constructor fills
 * them once, and a caller can find an event's category by testing each list with Contains.
 */
using System.Collections.Generic;

namespace RENVATEC.Data {
    /// <summary>
    /// lists with event type id's
    /// </summary>
    public class PulseEventTypeIds {

        public List<int> TemperatureEventIdList { get; set; }
        public List<int> HumidityEventIdList { get; set; }
        public List<int> CrashEventIdList { get; set; }
        public List<int> VibrationEventIdList { get; set; }
        public List<int> PressureEventIdList { get; set; }
        public List<int> LightEventIdList { get; set; }
        public List<int> PCDMISEventIdList { get; set; }
        public List<int> PCDMISControllerEventList { get; set; }

        public PulseEventTypeIds() {
            Initialize();
        }

        /// <summary>
        /// initialize the id lists
        /// </summary>
        private void Initialize() {
            // No id appears in more than one list, so an id matches at most one category. Ids in
            // no list, such as 9, match none. The setters are public, so any list can be replaced
            // after construction.
            TemperatureEventIdList = new List<int>() { 3,12,13,19,20,21,22,29 };
            HumidityEventIdList = new List<int>() { 4,14,18,30 };
            CrashEventIdList = new List<int>() { 1,10,24,27 };
            VibrationEventIdList = new List<int>() { 2,11,23,28 };
            PressureEventIdList = new List<int>() {33,  34, 35, 36, 37, 38 };
            LightEventIdList = new List<int>() { 39,40, 41, 42, 43, 44 };
            PCDMISEventIdList = new List<int>() { 5,6, 7, 8 };
            PCDMISControllerEventList = new List<int>() { 17 };
        }
    }
}
