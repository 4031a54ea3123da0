using RENVATEC.Data.Models;
using System.Collections.Generic;

namespace RENVATEC.Service.Interfaces
{
    /// <summary>
    /// The Q-DAS quality statistics as the web controllers use them.
    /// </summary>
    public interface IQDASService
    {
        bool QDASEnabled { get; set; }
        string getSessionState();
        bool Disconnect();
        List<QDASChartType> GetChartTypes();
        Dictionary<string, QDASCharacteristic> GetCharacteristicsWithStatus(string uid);
        Dictionary<string, QDASPart> GetAllParts();
        string GetChart(QDASChartRequest chartRequest);
    }
}
