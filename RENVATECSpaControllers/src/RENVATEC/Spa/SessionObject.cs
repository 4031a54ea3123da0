using RENVATEC.Data;

namespace RENVATEC.Spa
{
    /// <summary>
    /// What the web application keeps in the ASP.NET session under SessionKey: the logged-in SPF
    /// user, and whether the session holds a licence. Session_Start puts an empty one there; Login
    /// fills it.
    /// </summary>
    public class SessionObject
    {
        public const string SessionKey = "SmartQualitySession";

        public bool Licensed { get; set; }

        public RENVATECUser SPFuser { get; set; }
    }
}
