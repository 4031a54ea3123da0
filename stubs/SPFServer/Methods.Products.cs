// Stand-in for the SPF server: the RENVATEC server methods for products, computed from the store.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace SPFServerStandIn
{
    static partial class Methods
    {
        static readonly Dictionary<string, Action<Ctx>> ProductHandlers = new Dictionary<string, Action<Ctx>>(StringComparer.OrdinalIgnoreCase)
        {
        };
    }
}
