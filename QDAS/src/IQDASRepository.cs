using RENVATEC.Data.Models;
using System.Collections.Generic;

namespace RENVATEC.Data.Repository
{
    /// <summary>
    /// One Q-DAS server session, as QDASService passes its calls on to it.
    /// </summary>
    public interface IQDASRepository
    {
        bool Enabled { get; set; }
        string getSessionState();
        bool Disconnect();
        List<QDASChartType> GetChartTypes();
        Dictionary<string, QDASCharacteristic> GetCharacteristicsWithStatus(string guid);
        Dictionary<string, QDASPart> GetAllParts();
        string GetChart(QDASChartRequest chartRequest);
        bool CheckoutLicense(RENVATECLicType licType);
        bool CheckinLicense(RENVATECLicType licType);
        int CheckLicenseCount(RENVATECLicType licType);
    }
}
