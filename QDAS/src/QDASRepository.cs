/*
 * Wraps a client for the Q-DAS web service and keeps one session handle that is reused across
 * calls, so callers can list parts, read characteristic statuses, render charts and manage product
 * licences. Every data method first calls verifyConnection, which tests the session with a
 * throwaway query and reconnects through Connect when the test fails or no session exists. Each
 * operation then builds a server-side query, may attach a filter, reads its results as XML
 * strings, and frees the query and filter handles before returning. Most methods report failure
 * through null, empty, -1 or false results. An exception partway through frees whatever handles
 * were taken and drops the session through Disconnect. While Enabled is false, Connect, Disconnect
 * and verifyConnection return false without calling the service.
 */
using RENVATEC;
using RENVATEC.Data.Models;
using RENVATEC.Data.Repository;
using RENVATECStrings.Properties;
using QDAS.QDASWebService;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;

namespace QDAS
{
    public class QDASRepository : IQDASRepository
    {
        #region Fields

        /// <summary>
        /// Starts at -1 and is passed as the first argument to every session-bound service call.
        /// Every Connect call that reaches the service overwrites it, so the value only identifies
        /// a live session while Connected is true.
        /// </summary>
        private int sessionHandle;
        /// <summary>
        /// One client serves the whole lifetime of the repository. The parameterless constructor
        /// takes its endpoint and binding from application configuration.
        /// </summary>
        private readonly Qdas_Web_ServiceClient session;

        /// <summary>
        /// These ids are both the keys of chartTypes and the graphic id sent to GetGraphicExt, so a
        /// chart request must carry one of them.
        /// </summary>
        private const int valueChartID = 3100;
        private const int histogramChartID = 3300;
        private const int formChartID = 5203;
        private const int boxChartID = 7100;
        private const int capabilityChartID = 7210;
        /// <summary>
        /// Pixel sizes passed as width and height to GetGraphicExt; GetChart picks the small or
        /// large pair from the chart type.
        /// </summary>
        private const int chartWidthSmall = 350;
        private const int chartHeightSmall = 350;
        private const int chartWidthLarge = 800;
        private const int chartHeightLarge = 800;

        /// <summary>
        /// Fixed catalogue built once in the constructor and keyed by graphic id. If GetChart is
        /// given a key that is not here, the lookup throws, the catch disconnects, and the method
        /// returns null.
        /// </summary>
        private readonly Dictionary<int, QDASChartType> chartTypes;

        private readonly RENVATECLogger logger;

        #endregion Fields

        #region Constructors

        /// <summary>
        /// Opens no session here; Enabled keeps its default of false, so nothing talks to the
        /// service until a caller enables it and a data method triggers verifyConnection.
        /// </summary>
        public QDASRepository()
        {
            logger = new RENVATECLogger();


            // ModuleID and LanguageID are sent on each WebConnectExt call, so changes to them only
            // take effect on the next Connect.
            ModuleID = 20;
            LanguageID = 44;
            sessionHandle = -1;
            Connected = false;

            session = new Qdas_Web_ServiceClient();

            // The form sheet entry uses the large size for both its small and large dimensions, so
            // a Small request for it still renders at 800 by 800, while the other four charts
            // render at 350 by 350.
            chartTypes = new Dictionary<int, QDASChartType>
            {
                {
                    valueChartID,
                    new QDASChartType
                    {
                        name = "Value Chart Individuals",
                        id = valueChartID,
                        smallheight = chartHeightSmall,
                        smallwidth = chartWidthSmall,
                        largeheight = chartHeightLarge,
                        largewidth = chartWidthLarge
                    }
                },
                {
                    histogramChartID,
                    new QDASChartType
                    {
                        name = "Histogram",
                        id = histogramChartID,
                        smallheight = chartHeightSmall,
                        smallwidth = chartWidthSmall,
                        largeheight = chartHeightLarge,
                        largewidth = chartWidthLarge
                    }
                },
                {
                    formChartID,
                    new QDASChartType
                    {
                        name = "Form Sheet Design 3",
                        id = formChartID,
                        smallheight = chartHeightLarge,
                        smallwidth = chartWidthLarge,
                        largeheight = chartHeightLarge,
                        largewidth = chartWidthLarge
                    }
                },
                {
                    boxChartID,
                    new QDASChartType
                    {
                        name = "Box Plot",
                        id = boxChartID,
                        smallheight = chartHeightSmall,
                        smallwidth = chartWidthSmall,
                        largeheight = chartHeightLarge,
                        largewidth = chartWidthLarge
                    }
                },
                {
                    capabilityChartID,
                    new QDASChartType
                    {
                        name = "Capability",
                        id = capabilityChartID,
                        smallheight = chartHeightSmall,
                        smallwidth = chartWidthSmall,
                        largeheight = chartHeightLarge,
                        largewidth = chartWidthLarge
                    }
                }
            };
        }

        #endregion Constructors

        #region Properties

        /// <summary>
        /// Master switch checked by Connect, Disconnect, verifyConnection, GetChartTypes and
        /// GetCharacteristicsWithStatus; the licence methods ignore it.
        /// </summary>
        public bool Enabled { get; set; }
        /// <summary>
        /// Set only from service results in Connect and Disconnect; verifyConnection trusts a false
        /// value and connects directly without testing the session first.
        /// </summary>
        public bool Connected { get; set; }
        public int LanguageID { get; set; }
        public int ModuleID { get; set; }

        #endregion Properties

        #region Methods

        /// <summary>
        /// Reports the cached handle without contacting the service, e.g. "QDAS handle: -1" before
        /// the first successful connect. It rethrows instead of swallowing exceptions.
        /// </summary>
        public string getSessionState()
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(logHeaderStr);

                string retVal = "QDAS handle: " + sessionHandle;

                logger.LogExit(logHeaderStr);

                return retVal;
            }
            catch (Exception)
            {
                logger.LogExit(logHeaderStr);

                throw;
            }
        }

        /// <summary>
        /// Returns true only when a usable session exists after the call. A missing session leads
        /// to a direct Connect. A stale session detected by the test query leads to a reconnect. An
        /// exception drops the session and returns false.
        /// </summary>
        private bool verifyConnection()
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(logHeaderStr);

                if (!Enabled)
                {
                    // do not initiate a session if QDAS is disabled
                    logger.LogExit(logHeaderStr);

                    return false;
                }

                if (!Connected)
                {
                    bool connect = Connect();

                    logger.LogExit(logHeaderStr);

                    return connect;
                }

                int queryHandle;
                // The query is created only to test that the session handle still works and is
                // released at once; any nonzero code is treated as a lost session.
                int result = session.CreateQuery(sessionHandle, out queryHandle);

                if (result == 0)
                {
                    // connection is still alive
                    session.FreeQuery(sessionHandle, queryHandle);

                    logger.LogExit(logHeaderStr);

                    return true;
                }
                else
                {
                    // Connected is still true on this path, so Connect first disconnects the stale
                    // handle before opening a new session.
                    bool connect = Connect();

                    logger.LogExit(logHeaderStr);

                    return connect;
                }
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                // Clearing the session here makes the next call start from a fresh Connect instead
                // of testing a handle that has just failed.
                Disconnect();
                
                logger.LogExit(logHeaderStr);

                return false;
            }
        }

        /// <summary>
        /// Finds the internal part key for a GUID by filtering a query on the GUID field. It
        /// returns -1 when there is no connection, a service call fails, or the reply cannot be
        /// parsed.
        /// </summary>
        private int getPartID(string guid)
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            int queryHandle = -1;
            int filterHandle = -1;

            try
            {
                logger.LogEnter(logHeaderStr);

                // Make sure we have a valid connection with QDAS.
                if (!verifyConnection())
                {
                    logger.LogExit(logHeaderStr);

                    return -1;
                }

                // CreateQuery
                int result = session.CreateQuery(sessionHandle, out queryHandle);

                if (result != 0)
                {
                    logger.LogExit(logHeaderStr);

                    return -1;
                }

                // CreateFilter                        
                string val = "{" + guid.ToUpper() + "}";
                // The GUID is sent in uppercase inside braces, e.g. "ab-12" becomes "{AB-12}", the
                // same braced form that GetAllParts strips from the values it reads.
                result = session.CreateFilter(sessionHandle, 1, 1997, val, 1, out filterHandle);

                if (result != 0)
                {
                    session.FreeQuery(sessionHandle, queryHandle);

                    logger.LogExit(logHeaderStr);

                    return -1;
                }

                // Every early return from here on frees exactly the handles taken so far: the
                // query alone after a failed filter, and both after a later failure.
                result = session.AddFilterToQuery(sessionHandle, queryHandle, filterHandle, 0, 0, 0);
                if (result != 0)
                {
                    session.FreeQuery(sessionHandle, queryHandle);
                    session.FreeFilter(sessionHandle, filterHandle);

                    logger.LogExit(logHeaderStr);

                    return -1;
                }

                List<QDASCharacteristic> chars = new List<QDASCharacteristic>();

                // GetFirstPartQuery
                string rowData;
                // The part key is read from the key attribute of the KFieldList element, not from
                // one of the requested Field entries.
                result = session.GetFirstPartQuery(sessionHandle, queryHandle, @"<FieldList><Field key=""1001"" /><Field key=""1997"" /></FieldList>", out rowData);

                if (result != 0)
                {
                    session.FreeQuery(sessionHandle, queryHandle);
                    session.FreeFilter(sessionHandle, filterHandle);

                    logger.LogExit(logHeaderStr);

                    return -1;
                }

                XDocument partDoc = XDocument.Parse(rowData);

                // First throws when the reply has no KFieldList element, and int.Parse below
                // throws on non-numeric text; both land in the catch and yield -1.
                string partId = partDoc.Descendants("KFieldList").First().Attribute("key").Value;

                session.FreeQuery(sessionHandle, queryHandle);
                session.FreeFilter(sessionHandle, filterHandle);

                logger.LogExit(logHeaderStr);

                return int.Parse(partId);
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                // Both handles start at -1, so the catch frees only those that the service
                // actually issued before the failure.
                if (queryHandle != -1)
                {
                    session.FreeQuery(sessionHandle, queryHandle);
                }

                if (filterHandle != -1)
                {
                    session.FreeFilter(sessionHandle, filterHandle);
                }

                Disconnect();

                logger.LogExit(logHeaderStr);

                return -1;
            }
        }

        /// <summary>
        /// Runs a query whose view is limited to one part key, forces evaluation, and then reads
        /// the part key, characteristic key, name and status text for each characteristic by index.
        /// It returns them keyed by name, or null on a connection or query failure or any
        /// exception.
        /// </summary>
        private Dictionary<string, QDASCharacteristic> GetCharacteristicsStatus(int partID)
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            Dictionary<string, QDASCharacteristic> characteristics = new Dictionary<string, QDASCharacteristic>();

            int queryHandle = -1;
            int filterHandle = -1;

            try
            {
                logger.LogEnter(logHeaderStr);

                // Make sure we have a valid connection with QDAS.
                if (!verifyConnection())
                {
                    logger.LogExit(logHeaderStr);

                    return null;
                }

                // Zero is the service's success code, and it is the only value treated as success
                // throughout this class.
                const int result = 0;

                // CreateQuery
                int halerr = session.CreateQuery(sessionHandle, out queryHandle);

                if (halerr != result)
                {
                    logger.LogExit(logHeaderStr);

                    return null;
                }

                //CreateFilter
                string val = "1";

                // For a part key of 42 the view is "<PartCharList><Part
                // key='42'/></PartCharList>", so the query and the count below cover only that
                // part.
                string viewName = "<PartCharList><Part key='" + partID + "'/></PartCharList>";

                halerr = session.CreateFilter(sessionHandle, 3, 0, val, 129, out filterHandle);

                halerr = session.AddFilterToQuery(sessionHandle, queryHandle, filterHandle, 2, 0, 0);

                // Of the three calls in this block, only the ExecuteQuery code is compared with
                // success; the filter calls' codes are overwritten.
                halerr = session.ExecuteQuery(sessionHandle, queryHandle, viewName);

                if (halerr != result)
                {
                    session.FreeQuery(sessionHandle, queryHandle);
                    session.FreeFilter(sessionHandle, filterHandle);

                    logger.LogExit(logHeaderStr);

                    return null;
                }

                // query for number of chars (chars in this part that are in this view)
                int charCount;

                halerr = session.GetGlobalInfo(sessionHandle, 1, 0, 6, out charCount);

                // force recalculate
                halerr = session.EvaluateAllChars(sessionHandle); 

                // Characteristic indices are 1-based and run up to charCount inclusive; the part
                // index stays 1 because the view holds a single part.
                for (int i = 1; i <= charCount; i++)
                {
                    string partId;
                    halerr = session.GetCharInfo(sessionHandle, 1000, 1, i, out partId);

                    string charId;
                    halerr = session.GetCharInfo(sessionHandle, 2000, 1, i, out charId);

                    string name;
                    halerr = session.GetCharInfo(sessionHandle, 2002, 1, i, out name);

                    string status;
                    string a1, a2, a3, a4, a5;
                    double d1, d2, d3, d4, d5;
                    int statResult;

                    // ATTENTION: Documentation says last parameter should be 32, but results indicate a status of 4 is accepted, which means the min limit is violated
                    halerr = session.GetStatResultEx(sessionHandle, 5520, 1, 1, i, 0, 4, 0, 0, 0, out status, out a1, out a2, out a3, out a4, out statResult, out d1, out d2, out d3, out d4, out d5);

                    // Only the status text from GetStatResultEx is kept; the other outputs are
                    // discarded. int.Parse throws on a non-numeric key, which discards the whole
                    // result and returns null from the catch.
                    QDASCharacteristic qdasChar = new QDASCharacteristic()
                    {
                        name = name,
                        charId = int.Parse(charId),
                        partId = int.Parse(partId),
                        status = status
                    };

                    logger.LogInfo("Q-DAS char name: " + name + " | char ID: " + charId + " | part ID: " + partId + " | status: " + status);

                    // Names are the dictionary key, so when two characteristics share a name the
                    // first is kept and each later one is only logged.
                    if (!characteristics.ContainsKey(name))
                    {
                        characteristics.Add(name, qdasChar);
                    }
                    else
                    {
                        logger.LogError("Duplicate QDASCharacteristic found: " + name, null);
                    }
                }

                session.FreeQuery(sessionHandle, queryHandle);
                session.FreeFilter(sessionHandle, filterHandle);

                logger.LogExit(logHeaderStr);

                return characteristics;
            }
            catch (Exception)
            {
                if (queryHandle != -1)
                {
                    session.FreeQuery(sessionHandle, queryHandle);
                }

                if (filterHandle != -1)
                {
                    session.FreeFilter(sessionHandle, filterHandle);
                }

                Disconnect();

                logger.LogExit(logHeaderStr);

                return null;
            }
        }

        private void getCharteristic()
        {
        }

        /// <summary>
        /// Always opens a fresh session: an existing one is disconnected first so its handle is
        /// released. The result mirrors Connected, which is true only when WebConnectExt returns 0
        /// and false after any exception.
        /// </summary>
        public bool Connect()
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(logHeaderStr);

                if (!Enabled)
                {
                    // do not initiate a session if QDAS is disabled
                    logger.LogExit(logHeaderStr);

                    return false;
                }

                if (Connected)
                {
                    Disconnect();
                }

                int result = session.WebConnectExt(ModuleID, LanguageID, 
                    "superuser", "<password>",
                    null, 67259, out sessionHandle);

                // The out parameter has already replaced sessionHandle even when the result is
                // nonzero, which is why Connected, not the handle, is the test of a live session.
                Connected = (result == 0);
            }
            catch (Exception ex)
            {
                logger.LogError("QDASRepository - QDAS Session Creation FAILED:" + ex.Message, null);

                Connected = false;
            }

            logger.LogExit(logHeaderStr);

            return Connected;
        }

        /// <summary>
        /// Any reply from WebDisconnect marks the session as disconnected, and the return value
        /// only reports whether the server accepted the request. If the call throws, Connected
        /// keeps its value. sessionHandle itself is not reset.
        /// </summary>
        public bool Disconnect()
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(logHeaderStr);

                if (!Enabled)
                {
                    // do not initiate a session if QDAS is disabled
                    logger.LogExit(logHeaderStr);

                    return false;
                }

                int result = session.WebDisconnect(sessionHandle);

                if (result == 0)
                {
                    Connected = false;

                    logger.LogExit(logHeaderStr);

                    return true;
                }
                else
                {
                    Connected = false;

                    return false;
                }
            }
            catch (Exception)
            {
                logger.LogExit(logHeaderStr);

                return false;
            }
        }

        /// <summary>
        /// Returns a new list over the catalogue values, so callers can add or remove entries
        /// without changing the dictionary, though the chart type objects are shared. It returns
        /// null while disabled.
        /// </summary>
        public List<QDASChartType> GetChartTypes()
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(logHeaderStr);

                List<QDASChartType> retVal = !Enabled ? null : new List<QDASChartType>(chartTypes.Values);

                logger.LogExit(logHeaderStr);

                return retVal;
            }
            catch (Exception)
            {
                logger.LogExit(logHeaderStr);

                return null;
            }
        }

        /// <summary>
        /// Builds a query filtered by the requested measurements and viewed on one part and
        /// characteristic, executes it with calculation, re-evaluates, and renders the chosen
        /// chart. It returns the text of the first Image element of the reply, or null on any
        /// failed step or exception.
        /// </summary>
        public string GetChart(QDASChartRequest chartRequest)
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            int queryHandle = -1;
            int filterHandle = -1;

            try
            {
                logger.LogEnter(logHeaderStr);

                // Make sure we have a valid connection with QDAS.
                if (!verifyConnection())
                {
                    logger.LogExit(logHeaderStr);

                    return null;
                }

                // CreateQuery
                int result = session.CreateQuery(sessionHandle, out queryHandle);

                if (result != 0)
                {
                    logger.LogExit(logHeaderStr);

                    return null;
                }

                //CreateFilter
                result = session.CreateFilter(sessionHandle, 3, 0, "" + chartRequest.Measurements, 129, out filterHandle);
                // The filter value is chartRequest.Measurements converted to text; if filter
                // creation fails, only the query exists so far, so only the query is freed.
                if (result != 0)
                {
                    session.FreeQuery(sessionHandle, queryHandle);

                    logger.LogExit(logHeaderStr);

                    return null;
                }

                result = session.AddFilterToQuery(sessionHandle, queryHandle, filterHandle, 2, 0, 0);
                if (result != 0)
                {
                    session.FreeQuery(sessionHandle, queryHandle);
                    session.FreeFilter(sessionHandle, filterHandle);

                    logger.LogExit(logHeaderStr);

                    return null;
                }

                // Executequery
                string viewName = "<PartCharList><Part key='" + chartRequest.Characteristic.partId + "'><Char key = '" + chartRequest.Characteristic.charId + "'/></Part></PartCharList>";

                // The view names one part and one characteristic; for partId 42 and charId 7 it is
                // "<PartCharList><Part key='42'><Char key = '7'/></Part></PartCharList>". With
                // errorCheckOnly 0, the comparison below passes false, which requests the full
                // check.
                const int errorCheckOnly = 0;//1 = only errorcheck; 0 = Full check
                const bool calculate = true;//true = calculate; false = dont calculate

                result = session.ExecuteQuery_Ext(sessionHandle, queryHandle, viewName, errorCheckOnly > 0, calculate);

                if (result != 0)
                {
                    session.FreeQuery(sessionHandle, queryHandle);
                    session.FreeFilter(sessionHandle, filterHandle);

                    logger.LogExit(logHeaderStr);

                    return null;
                }

                // force recalculate
                result = session.EvaluateAllChars(sessionHandle);

                if (result != 0)
                {
                    session.FreeQuery(sessionHandle, queryHandle);
                    session.FreeFilter(sessionHandle, filterHandle);

                    logger.LogExit(logHeaderStr);

                    return null;
                }

                // Generate graphic
                QDASChartType chartType = chartTypes[chartRequest.Chart];

                // Only the Small size value selects the small dimensions; every other Size value
                // falls through to the large pair, e.g. a histogram is 350 by 350 for Small and
                // 800 by 800 otherwise.
                int width, height;
                if (chartRequest.Size == (int)QDASChartSize.Small)
                {
                    height = chartTypes[chartRequest.Chart].smallheight;
                    width = chartTypes[chartRequest.Chart].smallwidth;
                }
                else
                {
                    height = chartTypes[chartRequest.Chart].largeheight;
                    width = chartTypes[chartRequest.Chart].largewidth;
                }

                string graphicString;
                // Part and characteristic indices are both 1 because the executed view contains
                // exactly one of each.
                result = session.GetGraphicExt(sessionHandle, chartType.id, 0, 1, 1, 0, 0, 0, 0, 0, 0, 0, 0, width, height, 0, 0, 0, 1, out graphicString);

                if (result != 0)
                {
                    session.FreeQuery(sessionHandle, queryHandle);
                    session.FreeFilter(sessionHandle, filterHandle);

                    logger.LogExit(logHeaderStr);

                    return null;
                }

                session.FreeQuery(sessionHandle, queryHandle);
                session.FreeFilter(sessionHandle, filterHandle);

                XDocument imgDoc = XDocument.Parse(graphicString);

                // First throws when the reply has no Image element; the catch then returns null
                // and drops the session.
                string graphic = imgDoc.Descendants("Image").First().Value;

                logger.LogExit(logHeaderStr);

                return graphic;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                if (queryHandle != -1)
                {
                    session.FreeQuery(sessionHandle, queryHandle);
                }

                if (filterHandle != -1)
                {
                    session.FreeFilter(sessionHandle, filterHandle);
                }

                Disconnect();

                logger.LogExit(logHeaderStr);

                return null;
            }
        }

        /// <summary>
        /// Resolves the GUID to a part key through a full GetAllParts listing on every call, then
        /// delegates to GetCharacteristicsStatus. An unknown GUID leaves partID at -1, and the
        /// status query still runs with that key. If GetAllParts returns null, the lookup throws
        /// and the catch returns null.
        /// </summary>
        public Dictionary<string, QDASCharacteristic> GetCharacteristicsWithStatus(string guid)
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(logHeaderStr);

                logger.LogInfo("Q-DAS Part GUID: " + guid);

                if (!Enabled)
                {
                    return null;
                }

                int partID = -1;
                Dictionary<string, QDASPart> allParts = GetAllParts();
                QDASPart currPart = null;

                if (guid != null)
                    guid = guid.ToUpper();

                if (allParts.TryGetValue(guid, out currPart))
                {
                    partID = currPart.id;
                }
                
                logger.LogInfo("Q-DAS Part ID: " + partID);

                logger.LogExit(logHeaderStr);

                return GetCharacteristicsStatus(partID);
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);

                logger.LogExit(logHeaderStr);

                return null;
            }
        }

        /// <summary>
        /// Walks every part with the service's first and next cursor on an unfiltered query. Each
        /// part's GUID, with braces removed, is mapped to its numeric key, so "{AB12}" is stored
        /// under "AB12". A missing connection or a failed first read yields an empty dictionary,
        /// while an exception yields null.
        /// </summary>
        public Dictionary<string, QDASPart> GetAllParts()
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            int queryHandle = -1;

            try
            {
                logger.LogEnter(logHeaderStr);

                // The case-insensitive comparer lets lookups in GetCharacteristicsWithStatus match
                // GUIDs regardless of letter case.
                Dictionary<string, QDASPart> parts = new Dictionary<string, QDASPart>(StringComparer.OrdinalIgnoreCase);

                // Make sure we have a valid connection with QDAS.
                if (!verifyConnection())
                {
                    logger.LogExit(logHeaderStr);

                    return parts;
                }

                const int result = 0;

                // CreateQuery
                int queryErr = session.CreateQuery(sessionHandle, out queryHandle);

                if (queryErr != result)
                {
                    logger.LogInfo("1: result != 0");
                    logger.LogExit(logHeaderStr);

                    return parts;
                }

                // GetFirstPartQuery
                string rowData;
                int getFirstPartErr = session.GetFirstPartQuery(
                    sessionHandle, queryHandle, 
                    "<FieldList><Field key=\"1997\"/></FieldList>",
                    out rowData
                );

                if (getFirstPartErr != result)
                {
                    session.FreeQuery(sessionHandle, queryHandle);

                    logger.LogInfo("2: result != 0");
                    logger.LogExit(logHeaderStr);

                    return parts;
                }

                XDocument firstDoc = XDocument.Parse(rowData);

                string id = firstDoc.Descendants("KFieldList").First().Attribute("key").Value;
                // The GUID comes from the value attribute of the first Field element and the key
                // from the KFieldList key attribute, the same layout that getPartID reads.
                string partGUID = firstDoc.Descendants("Field").First().Attribute("value").Value;

                // QDAS GUID
                partGUID = partGUID.Replace("{", "").Replace("}", "");
                QDASPart part = new QDASPart { Name = partGUID, id = Convert.ToInt32(id) };

                parts.Add(part.Name, part);

                // loop for each additional part
                while (session.GetNextPartQuery(sessionHandle, queryHandle, out rowData) == 0)
                {
                    // The loop continues while GetNextPartQuery returns 0; the first nonzero code,
                    // whether end of data or an error, ends the listing without being reported.
                    XDocument nextDoc = XDocument.Parse(rowData);

                    id = nextDoc.Descendants("KFieldList").First().Attribute("key").Value;
                    partGUID = nextDoc.Descendants("Field").First().Attribute("value").Value;

                    partGUID = partGUID.Replace("{", "").Replace("}", "");
                    logger.LogInfo("Q-DAS Part name: " + partGUID + " ||  ID: " + id);
                    part = new QDASPart { Name = partGUID, id = Convert.ToInt32(id) };

                    // After braces are stripped and case is ignored, a repeated GUID keeps its
                    // first part; later ones are dropped without logging.
                    if (!parts.ContainsKey(part.Name))
                    {
                        parts.Add(part.Name, part);
                    }
                }

                session.FreeQuery(sessionHandle, queryHandle);

                logger.LogExit(logHeaderStr);

                return parts;
            }
            catch (Exception ex)
            {
                if (queryHandle != -1)
                {
                    session.FreeQuery(sessionHandle, queryHandle);
                }

                Disconnect();

                logger.LogError("Q-DAS Exception: " + ex.Message, null);

                logger.LogExit(logHeaderStr);

                return null;
            }
        }

        /// <summary>
        /// Needs no session handle and does not call verifyConnection, so it works even while
        /// disconnected or disabled; the licence type is sent as its integer value and only a 0
        /// reply counts as success.
        /// </summary>
        public bool CheckoutLicense(RENVATECLicType licType)
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(logHeaderStr);

                const int result = 0;
                int retVal = session.OccupyProductLicence((int)licType);
                
                if(retVal == result)
                {
                    logger.LogExit(logHeaderStr);

                    return true;
                }
                else
                {
                    logger.LogExit(logHeaderStr);

                    return false;
                }
            }
            catch (Exception)
            {
                logger.LogExit(logHeaderStr);

                return false;
            }
        }

        /// <summary>
        /// Mirror of CheckoutLicense: releases one licence of the given type, and returns true only
        /// for a 0 reply and false on any other code or exception.
        /// </summary>
        public bool CheckinLicense(RENVATECLicType licType)
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(logHeaderStr);

                const int result = 0;
                int retVal = session.ReleaseProductLicence((int)licType);

                if (retVal == result)
                {
                    logger.LogExit(logHeaderStr);

                    return true;
                }
                else
                {
                    logger.LogExit(logHeaderStr);

                    return false;
                }
            }
            catch (Exception)
            {
                logger.LogExit(logHeaderStr);

                return false;
            }
        }

        /// <summary>
        /// Returns the free count reported by the service and discards the total. It returns -1 on
        /// a nonzero code or an exception, so 0 means the call worked but no licence is free.
        /// </summary>
        public int CheckLicenseCount(RENVATECLicType licType)
        {
            string logHeaderStr = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType?.FullName, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(logHeaderStr);

                const int result = 0;

                int licCount = 0;
                int totalLicCount = 0;
                int retVal = session.ProductLicenceFreeCount((int)licType, out licCount, out totalLicCount);

                if (retVal == result)
                {
                    logger.LogExit(logHeaderStr);

                    return licCount;
                }
                else
                {
                    logger.LogExit(logHeaderStr);

                    return -1;
                }
            }
            catch (Exception)
            {
                logger.LogExit(logHeaderStr);

                return -1;
            }
        }

        #endregion Methods
    }
}
