/*
 * Plain container of connection and logging settings: credentials, server and site names, file
 * server and site, vault path, debug options, host name, culture and a domain-account flag, with
 * no behavior of its own.
 */
namespace RENVATEC.Data
{
    public class RENVATECParameters
    {
        public string UserName { get; set; }
        public string Password { get; set; }
        public string ServerName { get; set; }
        public string SiteName { get; set; }
        public string FileServerName { get; set; }
        public string FileSiteName { get; set; }
        public string VaultPath { get; set; }
        public string DebugLevel { get; set; }
        public string DebugLogDirectory { get; set; }
        public string HostName { get; set; }
        public bool IsDomainAccount { get; set; }
        public string Culture { get; set; }

        public RENVATECParameters()
        {

        }
    }
}
