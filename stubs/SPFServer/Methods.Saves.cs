// Stand-in for the SPF server: saves. The client sends an object it created in its session as a
// create again when it is changed later (its status stays Created, and a create carries no
// OBID); the server knows objects by UID, so a create whose class and UID name a live object is
// applied to that object as an update.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace SPFServerStandIn
{
    static partial class Methods
    {
        static readonly Dictionary<string, Action<Ctx>> SaveHandlers = new Dictionary<string, Action<Ctx>>(StringComparer.OrdinalIgnoreCase)
        {
            ["WizardProcessor"] = c => { KnownCreatesAsUpdates(c); Loader(c); },
        };

        static void KnownCreatesAsUpdates(Ctx c)
        {
            foreach (XmlElement id in c.Query.SelectNodes("Container/Container[@CreatesAndInstructionsOnly='True']/*[not(self::DeleteInstruction)]/IObject[not(@OBID)]"))
            {
                var known = c.S.Live.FirstOrDefault(o => o.UID == id.GetAttribute("UID") && o.ClassDef == id.ParentNode.Name);
                if (known != null && id.GetAttribute("UID") != "") id.SetAttribute("OBID", known.OBID);
            }
        }
    }
}
