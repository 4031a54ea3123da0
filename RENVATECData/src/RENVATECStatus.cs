/*
 * Holds a name with its last known status text and a DateTime, with no behaviour.
 */
using System;

namespace RENVATEC.Data
{
    public class RENVATECStatus
    {
        public string Name {get;set;}
        public string LastKnownStatus {get;set;}
        public DateTime Time {get;set;}

        public RENVATECStatus()
        {
        }
    }
}
