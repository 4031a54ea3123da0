/*
 * Implements the service interface by passing every call straight to the injected repository,
 * adding no checks, caching or error handling of its own. Connection state, enablement and licence
 * handling all live in the repository, so this class behaves exactly as the repository it is
 * given.
 */
using RENVATEC;
using RENVATEC.Data.Models;
using RENVATEC.Data.Repository;
using RENVATEC.Service.Interfaces;
using System.Collections.Generic;

namespace QDAS
{
    public class QDASService : IQDASService
    {
        /// <summary>
        /// Whatever instance is injected receives every call unchanged; the constructor accepts
        /// null without checking, and calls made in that state fail.
        /// </summary>
        public readonly IQDASRepository qdasRepository;

        public QDASService(IQDASRepository qdasRepository)
        {
            this.qdasRepository = qdasRepository;
        }

        public string getSessionState()
        {
            return qdasRepository.getSessionState();
        }

        /// <summary>
        /// Reads and writes the repository's Enabled flag directly, so switching it off here stops
        /// new sessions from being opened.
        /// </summary>
        public bool QDASEnabled
        {
            get { return qdasRepository.Enabled; }
            set { qdasRepository.Enabled = value; }
        }

        public bool Disconnect()
        {
            return qdasRepository.Disconnect();
        }

        public List<QDASChartType> GetChartTypes()
        {
            return qdasRepository.GetChartTypes();
        }

        public Dictionary<string, QDASCharacteristic> GetCharacteristicsWithStatus(string uid)
        {
            return qdasRepository.GetCharacteristicsWithStatus(uid);
        }

        public Dictionary<string, QDASPart> GetAllParts()
        {
            return qdasRepository.GetAllParts();
        }

        public string GetChart(QDASChartRequest chartRequest)
        {
            return qdasRepository.GetChart(chartRequest);
        }

        public bool CheckoutLicense(RENVATECLicType licType)
        {
            return qdasRepository.CheckoutLicense(licType);
        }

        public bool CheckinLicense(RENVATECLicType licType)
        {
            return qdasRepository.CheckinLicense(licType);
        }

        public int CheckLicenseCount(RENVATECLicType licType)
        {
            return qdasRepository.CheckLicenseCount(licType);
        }
    }
}
