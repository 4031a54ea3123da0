/*
 * Groups event ids into warning, critical and error lists, which the constructor fills with fixed
 * values.
 */
using System.Collections.Generic;

namespace RENVATEC.Data.Models
{
    public class PulseEventTypesStates
    {
        //List of states and the PulseEventId representing one of those states.
        public List< int > WarningEventsList { get; set; }
        public List< int > CriticalEventsList { get; set; }
        public List< int > ErrorEventsList { get; set; }

        public PulseEventTypesStates()
        {
            Initialize();
        }

        void Initialize()
        {
            this.WarningEventsList = new List<int> { 10, 11, 12, 13, 14, 15, 34, 36, 40, 42 };
            this.CriticalEventsList = new List<int> { 18, 19, 20, 21, 22, 23, 24, 25, 35, 37, 41, 43 };
            // As written, no id appears in two lists, so an id matches at most one state; an id
            // such as 26 is in none of them.
            this.ErrorEventsList = new List<int> { 16, 17 };
        }
    }
}
