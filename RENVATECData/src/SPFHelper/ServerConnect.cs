using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Xml;
using RENVATEC.Data.Models;
using RENVATECStrings;
using SPF;
using SPF.Client;
using SPF.Client.Administration;
using SPF.Client.Common;
using SPF.Client.Schema;
using SPF.Client.Schema.Analytics;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;

namespace RENVATEC.Data.SPFHelper {
    /// <summary>
    /// SPF Server connection
    /// </summary>
    public class ServerConnect {
        /// <summary>
        /// Logger
        /// </summary>
        private readonly RENVATECLogger logger;

        /// <summary>
        /// Connected SPF session
        /// </summary>
        private SPFSession _spfSession;

        /// <summary>
        /// Loggin user
        /// </summary>
        private RENVATECLoginUser _renvatecLoginUser;

        /// <summary>
        /// Server request object
        /// </summary>
        private ServerRequest _serverRequest;

        /// <summary>
        /// SPF server connection constructor
        /// </summary>
        public ServerConnect(SPFSession i_SPFSession) {
            // The logger is created before the null check, so it exists even though the
            // constructor then throws for a null session.
            logger = new RENVATECLogger();
            _spfSession = i_SPFSession;
            // A ServerConnect never holds a null session after construction; every request path
            // relies on this.
            if (_spfSession == null) {
                throw new Exception("Not connected to SMART Quality Server.");
            }
            _renvatecLoginUser = new RENVATECLoginUser(i_SPFSession);
        }

        /// <summary>
        /// Get connected session
        /// </summary>
        public SPFSession SPFSession {
            get { return _spfSession; }
        }

        /// <summary>
        /// Get logged in user
        /// </summary>
        public RENVATECLoginUser RENVATECLoginUser {
            get { return _renvatecLoginUser; }
        }

        /// <summary>
        /// Get server response
        /// </summary>
        public XmlDocument ServerResponse {
            // Null until the first request is created; afterwards it reflects the most recent
            // request, since all public query methods share one request field.
            get {
                if (_serverRequest == null) {
                    return null;
                }
                return _serverRequest.Response;
            }
        }

        /// <summary>
        /// This method will get the default products. The default product list is based on what scope (factory) the user is logged in as.
        /// The server is query for RENVATEC products within the current factory scope the user has been authenticated as. 
        /// </summary>
        public void GetDefaultProducts() {
            // The logged method name is built from reflection so enter and exit entries match the
            // calling method.
            System.Type typeFromHandle = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName =
                string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                    (typeFromHandle != null)
                        ? typeFromHandle.FullName
                        : string.Empty, MethodBase.GetCurrentMethod().Name);
            try {
                logger.LogEnter(methodName);

                // Default products reuse the filtered-products server method with both scope and
                // access types set to "both".
                CreateRequest("RENVATECGetProductsFiltered");
                AddRequestElement("RENVATECDataScopeType", "BothPublicPrivateScope");
                AddRequestElement("RENVATECDataAccessType", "BothPublicPrivateAccess");

                // Add all accessible plants the user has been authenticated to
                IObjectEnumerator factoryEnum = _renvatecLoginUser.AccessibleFactories.GetEnumerator();
                // One PlantUID element is added per accessible factory; with no factories the
                // request carries no plant filter at all.
                while (factoryEnum.MoveNext()) {
                    // Factory is SPFPlant IObject
                    IObject factory = factoryEnum.Value;
                    AddRequestElement("PlantUID", factory.UID);
                }
                ExecuteRequest();
                logger.LogExit(methodName);
            } catch (Exception) {
                // Exit is logged on failure too, so every enter entry has a matching exit before
                // the exception is rethrown unchanged.
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// This method will get the filter products base on product query parameters. 
        /// This method is more generic to allow for future ad-hoc product searching. 
        /// </summary>
        /// <param name="i_QueryParamenters">Query params object</param>
        public void GetFilteredProducts(ProductQueryParameters i_QueryParamenters) {
            System.Type typeFromHandle = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName =
                string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                    (typeFromHandle != null)
                        ? typeFromHandle.FullName
                        : string.Empty, MethodBase.GetCurrentMethod().Name);
            try {
                logger.LogEnter(methodName);
                CreateRequest("RENVATECGetProductsFiltered");

                // Empty or null filters are left out of the request rather than sent as empty
                // values.
                if (!string.IsNullOrEmpty(i_QueryParamenters.ProductID)) {
                    AddRequestElement("ProductID", i_QueryParamenters.ProductID);
                }
                if (!string.IsNullOrEmpty(i_QueryParamenters.ProductName)) {
                    AddRequestElement("ProductName", i_QueryParamenters.ProductName);
                }
                int noOfDays;
                // A CreateInDays value that is not a whole number is ignored silently. For
                // example, "7" sends a from-date of seven days before the current UTC time.
                if (!string.IsNullOrEmpty(i_QueryParamenters.CreateInDays) && Int32.TryParse(i_QueryParamenters.CreateInDays, out noOfDays)) {
                    string fromDate = SPFDate.CreateServer(DateTime.UtcNow.AddDays(-noOfDays)).ToServerString();
                    AddRequestElement("CreatedFromDate", fromDate);
                }

                // The enum names are sent as text, so renaming an enum member changes what the
                // server receives.
                AddRequestElement("RENVATECDataScopeType", i_QueryParamenters.DataScope.ToString());
                AddRequestElement("RENVATECDataAccessType", i_QueryParamenters.AssessType.ToString());

                // Plant scopes are only sent when the data scope is not public-only; for
                // PublicScope any Scopes list is ignored.
                if (i_QueryParamenters.DataScope != RENVATECDataScopeTypes.PublicScope && i_QueryParamenters.Scopes != null) {
                    foreach (var productScope in i_QueryParamenters.Scopes) {
                        AddRequestElement("PlantUID", productScope);
                    }
                }

                ExecuteRequest();
                logger.LogExit(methodName);
            } catch (Exception) {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// This method will get the product assembly data. 
        /// </summary>
        /// <param name="i_ProductID">String value of product id</param>
        public void GetProductAssembly(string i_ProductID) {
            System.Type typeFromHandle = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName =
                string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                    (typeFromHandle != null)
                        ? typeFromHandle.FullName
                        : string.Empty,
                    MethodBase.GetCurrentMethod().Name);

            try {
                logger.LogEnter(methodName);
                CreateRequest("RENVATECGetAssemblyLine");
                AddRequestElement("ProductID", i_ProductID);
                ExecuteRequest();
                logger.LogExit(methodName);
            } catch (Exception) {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// This method will get the production readiness view data
        /// </summary>
        /// <param name="i_ProductID">String product name</param>
        /// <param name="i_Revision">String revision name</param>
        public void GetmyVRViewData(string i_ProductID, string i_Revision) {
            System.Type typeFromHandle = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName =
                string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                    (typeFromHandle != null)
                        ? typeFromHandle.FullName
                        : string.Empty,
                    MethodBase.GetCurrentMethod().Name);

            try {
                logger.LogEnter(methodName);
                CreateRequest("RENVATECGetmyVRViewData");
                AddRequestElement("ProductID", i_ProductID);
                AddRequestElement("ProductRevision", i_Revision);
                // Only the view file is requested, not the full view data.
                AddRequestElement("ViewFileOnly", "True");
                ExecuteRequest();
                logger.LogExit(methodName);
            } catch (Exception) {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// This method will get the part information data based on the input product name.
        /// </summary>
        /// <param name="productID">String product name</param>
        public void GetPartInfoForProductView(string productID) {
            System.Type typeFromHandle = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName =
                string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                    (typeFromHandle != null)
                        ? typeFromHandle.FullName
                        : string.Empty,
                    MethodBase.GetCurrentMethod().Name);

            try {
                logger.LogEnter(methodName);
                CreateRequest("RENVATECGetPartInfoForProductView");
                AddRequestElement("ProductID", productID);
                ExecuteRequest();
                logger.LogExit(methodName);
            } catch (Exception) {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// This method get the part information document file to be exported.
        /// </summary>
        /// <param name="productID">String product name</param>
        public void GetPartDocuments(string productID) {
            System.Type typeFromHandle = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName =
                string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                    (typeFromHandle != null)
                        ? typeFromHandle.FullName
                        : string.Empty,
                    MethodBase.GetCurrentMethod().Name);

            try {
                logger.LogEnter(methodName);
                CreateRequest("RENVATECGetPartDetailsInfo");
                AddRequestElement("ProductID", productID);
                // Limits the part details to documents, which is what the export needs.
                AddRequestElement("ProductDetails", "DocumentsOnly");
                ExecuteRequest();
                logger.LogExit(methodName);
            } catch (Exception) {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// This method return the part information document files to be exported.
        /// </summary>
        /// <param name="revisionUIDs">List of product revision UIDs</param>
        public XmlNode GetPartsInfoWithRevisionUIDs(List<string> revisionUIDs) {
            System.Type typeFromHandle = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName =
                string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                    (typeFromHandle != null)
                        ? typeFromHandle.FullName
                        : string.Empty,
                    MethodBase.GetCurrentMethod().Name);

            try {
                logger.LogEnter(methodName);
                CreateRequest("RENVATECGetPartsInfoWithUIDs");
                // A null list throws here; an empty list sends a request with no revision UIDs.
                foreach (string revUID in revisionUIDs) {
                    AddRequestElement("RevisionUID", revUID);
                }
                ExecuteRequest();
                // Returns null when the response has no Parts element, and it is not an error.
                XmlNode retValue = ServerResponse.SelectSingleNode(".//Parts");
                logger.LogExit(methodName);
                return retValue;
            } catch (Exception) {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// This method will retrieve SPF object that meets the criteria value passed in.
        /// </summary>
        /// <param name="colorMapId">String of input color parameters</param>
        /// <returns>1 SPF objec to be be retrieved base on the criteria </returns>
        public IObject GetColorMapCriteria(string colorMapId) {
            System.Type typeFromHandle = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName =
                string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                    (typeFromHandle != null)
                        ? typeFromHandle.FullName
                        : string.Empty,
                    MethodBase.GetCurrentMethod().Name);

            try {
                logger.LogEnter(methodName);
                // The colour map is looked up by name, so colorMapId serves as both its name and
                // its identifier.
                IObject retObject = _spfSession.GetObjectByName(colorMapId, "IMMSColorMap");

                logger.LogExit(methodName);
                return retObject;
            } catch (Exception) {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// This method will input all the criteria to a new SPF object.
        /// </summary>
        /// <param name="colorMapCriteria">ColorMapCriteria object contain color name and cirteria</param>
        /// <returns>Create Color Criteria, return true if SPF object it sucessfully save to database</returns>
        public bool SetColorMap(ColorMapCriteria colorMapCriteria) {
            System.Type typeFromHandle = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName =
                string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                    (typeFromHandle != null)
                        ? typeFromHandle.FullName
                        : string.Empty,
                    MethodBase.GetCurrentMethod().Name);

            try {
                logger.LogEnter(methodName);

                ContainerObjectDictionary cod = new ContainerObjectDictionary(ref _spfSession);

                // Convert.ToDateTime parses using the current culture, so the date strings must
                // match it; a null string gives DateTime.MinValue.
                DateTime startDate = Convert.ToDateTime(colorMapCriteria.startDate);
                DateTime endDate = Convert.ToDateTime(colorMapCriteria.endDate);

                // The object is only built in the local container here; nothing reaches the server
                // until the wizard request below runs.
                IObject colorMap = cod.CreateObject("RENVATECColorMap", colorMapCriteria.colorMapId, colorMapCriteria.colorMapId, "");
                colorMap.Interfaces["IMMSColorMap"].Properties["RENVATECColorMapType"].SetValue(colorMapCriteria.colorMapType);
                colorMap.Interfaces["IMMSColorMap"].Properties["RENVATECColorMapNumberCycles"].SetValue(colorMapCriteria.numberCycles);
                colorMap.Interfaces["IMMSColorMap"].Properties["RENVATECColorCyclesPerSecond"].SetValue(colorMapCriteria.cyclesPerSecond);
                colorMap.Interfaces["IMMSColorMap"].Properties["RENVATECColorMapStartDate"].SetValue(SPFDate.CreateServer(startDate));
                colorMap.Interfaces["IMMSColorMap"].Properties["RENVATECColorMapEndDate"].SetValue(SPFDate.CreateServer(endDate));
                colorMap.Interfaces["IMMSColorMap"].Properties["RENVATECColorMapNegativeLowerValue"].SetValue(colorMapCriteria.negativeLowerValue);
                colorMap.Interfaces["IMMSColorMap"].Properties["RENVATECColorMapPositiveLowerValue"].SetValue(colorMapCriteria.positiveLowerValue);
                colorMap.Interfaces["IMMSColorMap"].Properties["RENVATECColorMapNegativeStepCount"].SetValue(colorMapCriteria.negativeStepCount);
                colorMap.Interfaces["IMMSColorMap"].Properties["RENVATECColorMapPositiveStepCount"].SetValue(colorMapCriteria.positiveStepCount);
                colorMap.Interfaces["IMMSColorMap"].Properties["RENVATECColorMapWebCamState"].SetValue(WebCameraStateToXMLData(colorMapCriteria));

                // The revision is validated after the colour map is built locally; if it fails,
                // the container is discarded and nothing is saved.
                IObject RevObj = _spfSession.GetObjectByUIDAndDomain(colorMapCriteria.revisionId, "SPFAUTHORING");
                if (RevObj == null || !RevObj.Interfaces.Contains("IMMSExternalProductRevision")) {
                    throw new Exception("Part Revision UID is not valid: " + colorMapCriteria.revisionId);
                }
                else {
                    // The relationship must be in the container before its node is serialised, or
                    // the colour map is saved without a link to its revision.
                    cod.CreateRel("RENVATECPartRevisionColorMap", RevObj, colorMap);
                    ServerRequest request = cod.SPFSession.CreateRequest("WizardProcessor");
                    request.AddQueryElement(cod.GetNode(NodeOutputTypes.XmlBasic));
                    request.Execute();
                    // On success the method always returns true; failures surface only as
                    // exceptions, never as false.
                    if (request.HasFailures()) {
                        throw request.GetFailureException();
                    }
                    logger.LogExit(methodName);

                    return true;
                }
            } catch (Exception) {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// This method will convert color map criteria information into an XML string for the web camera field on the color map SPF object.
        /// </summary>
        /// <param name="colorMapCriteria">ColorMapCriteria object</param>
        /// <returns>colorMapCriteria object into an XML string</returns>
        private string WebCameraStateToXMLData(ColorMapCriteria colorMapCriteria) {
            System.Type typeFromHandle = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName =
                string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                    (typeFromHandle != null)
                        ? typeFromHandle.FullName
                        : string.Empty,
                    MethodBase.GetCurrentMethod().Name);
            try {
                logger.LogEnter(methodName);
                // The writer must be disposed before reading the StringWriter, otherwise buffered
                // output would be missing.
                using (StringWriter stringWriter = new StringWriter()) {
                    using (XmlWriter writer = XmlWriter.Create(stringWriter)) {
                        writer.WriteStartElement("WebCameraState");
                        // ToString uses the current culture, so decimal separators in the stored
                        // XML depend on the server locale.
                        writer.WriteAttributeString("pX", colorMapCriteria.positionX.ToString());
                        writer.WriteAttributeString("pY", colorMapCriteria.positionY.ToString());
                        writer.WriteAttributeString("pZ", colorMapCriteria.positionZ.ToString());
                        writer.WriteAttributeString("tX", colorMapCriteria.targetX.ToString());
                        writer.WriteAttributeString("tY", colorMapCriteria.targetY.ToString());
                        writer.WriteAttributeString("tZ", colorMapCriteria.targetZ.ToString());
                        writer.WriteAttributeString("oW", colorMapCriteria.orientationW.ToString());
                        writer.WriteAttributeString("oX", colorMapCriteria.orientationX.ToString());
                        writer.WriteAttributeString("oY", colorMapCriteria.orientationY.ToString());
                        writer.WriteAttributeString("oZ", colorMapCriteria.orientationZ.ToString());
                        writer.WriteEndElement();
                    }
                    XmlDocument tempDocument = new XmlDocument();
                    // Reloading and taking OuterXml removes the XML declaration that XmlWriter
                    // writes, leaving only the WebCameraState element.
                    tempDocument.LoadXml(stringWriter.ToString());
                    string retValue = tempDocument.SelectSingleNode(".//WebCameraState").OuterXml;
                    logger.LogExit(methodName);
                    return retValue;
                }
            } catch (Exception) {
                logger.LogExit(methodName);
                throw;
            }
        }

        /// <summary>
        /// Get all hub sensors for the machines of the specified factory and return in the form of a list of PulseMachines
        /// </summary>
        /// <param name="factoryUid">The UID of the factory that contains the machines</param>
        /// <returns>A list of PulseMachine objects</returns>
        public IList<PulseMachine> GetHubSensorsForFactory(string factoryUid) {
            IList<PulseMachine> retValue = new List<PulseMachine>();
            try {
                // A null session or empty factory UID returns an empty list instead of throwing.
                if (_spfSession != null && !string.IsNullOrEmpty(factoryUid)) {
                    var factoryObj = _spfSession.GetObjectByUIDAndDomain(factoryUid, "SPFREFERENCE");
                    if (factoryObj == null) {
                        throw new Exception("Factory with UID doesn't exist in database, UID = " + factoryUid);
                    }
                    var request = _spfSession.CreateRequest("RENVATECExpandGraphDef");
                    request.AddQueryElement(factoryObj.GetObjectNode());
                    request.AddQueryElement("GraphDefUID", "DGD_RENVATECPulseSensorFactoryGraph");
                    request.AddQueryElement("IgnoreConfig", "True");
                    request.AddQueryElement("IncludeRel", "False");
                    request.Execute();
                    if (request.HasFailures()) {
                        throw request.GetFailureException();
                    }

                    // Only the first Container element in the response is used.
                    var containersFound = _spfSession.InstantiateContainer(request.Response.GetElementsByTagName("Container").Item(0));

                    // The graph is read as containers, then machines, then sensors. Hubs are not
                    // objects of their own and are derived from each sensor's hub ID.
                    foreach (StructuredObject containerObj in containersFound.GetStructure()) {

                        foreach (StructuredObject machineObj in containerObj.Children) {
                            PulseMachine machine = convertToMachine(machineObj.IObject);

                            PulseHub hub = null;
                            foreach (StructuredObject hubSensorObj in machineObj.Children) {
                                string hubId = hubSensorObj.IObject.Interfaces["IMMSPulseSensor"].Properties["RENVATECPulseHubId"].ToDisplayString();
                                // Sensors are grouped into hubs only while they arrive in a row
                                // with the same hub ID. If sensors of one hub are separated, that
                                // hub appears more than once; for example, A, B, A gives three
                                // hubs.
                                if (hub != null && hub.Name != hubId) {
                                    machine.PulseHubs.Add(hub);
                                    hub = null;
                                }

                                if (hub == null) {
                                    hub = new PulseHub {
                                        UID = hubId,
                                        Name = hubId,
                                        PulseSensors = new List<PulseSensor>(),
                                        MachineUID = machine.UID,
                                        ID = machine.UID + "-" + hubSensorObj.IObject.UID
                                    };
                                }
                                PulseSensor sensor = convertToSensor(machine.UID, hubSensorObj.IObject);
                                hub.PulseSensors.Add(sensor);
                            }
                            // The last hub is flushed after the loop; a machine with no sensors
                            // gets an empty hub list.
                            if (hub != null) {
                                machine.PulseHubs.Add(hub);
                            }
                            retValue.Add(machine);
                        }
                    }
                }
            } catch (Exception) {
                throw;
            }
            return retValue;
        }

        /// <summary>
        /// Get the hub data for the specified machine
        /// </summary>
        /// <param name="machineUid">The machine uid</param>
        /// <returns>A list of hubs</returns>
        public List<PulseHub> GetMachineHubData(string machineUid) {
            try {
                if (_spfSession != null && !string.IsNullOrEmpty(machineUid)) {
                    // Machines are looked up in the RENVATECCore domain, while factories use
                    // SPFREFERENCE.
                    var machObj = _spfSession.GetObjectByUIDAndDomain(machineUid, "RENVATECCore");
                    if (machObj != null) {
                        List<PulseHub> hubs = new List<PulseHub>();
                        // cExpandAll reloads the relationships from the server instead of using
                        // the local cache. Each related sensor object becomes its own PulseHub,
                        // one hub per sensor.
                        IObjectEnumerator hubEnum = machObj.GetEnd1Relationships().GetRels("RENVATECMachinePulseSensor", ExpandRelationSource.cExpandAll).GetEnd2s().GetEnumerator();
                        while (hubEnum.MoveNext()) {
                            PulseHub hub = convertToHub(hubEnum.Value);
                            hubs.Add(hub);
                        }
                        return hubs;
                    }
                }
            } catch (Exception) {
                throw;
            }
            // Returns null, not an empty list, when the session or UID is missing or the machine
            // is not found. A found machine with no sensors gives an empty list.
            return null;
        }

        /// <summary>
        /// Sets the machines hub data
        /// </summary>
        /// <param name="machineUID">The uid of the machine to set the hub data on</param>
        /// <param name="hubs">A list of hubs to be applied</param>
        public void SetMachineHubData(string machineUID, IList<PulseHub> hubs) {
            try {
                if (_spfSession != null) {
                    // A null hub list sends nothing. An empty list still sends a request that has
                    // only the machine UID.
                    if ((hubs != null)) {
                        var request = _spfSession.CreateRequest("RENVATECManageHubData");
                        request.AddQueryElement("MachineUID", machineUID);
                        foreach (PulseHub hub in hubs) {
                            // Only the sensors are sent, each tagged with its hub UID; a hub with
                            // no sensors adds nothing to the request.
                            foreach (PulseSensor sensor in hub.PulseSensors) {
                                request.AddQueryElement(convertToSensorNode(hub.UID, sensor));
                            }
                        }
                        request.Execute();
                        if (request.HasFailures()) {
                            throw request.GetFailureException();
                        }
                    }
                }
            } catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// Create a PulseMachine object and set the UID to corresponding value
        /// </summary>
        /// <param name="spfDataObject">The SPF data object containing the UID</param>
        /// <returns>The PulseMachine object</returns>
        private PulseMachine convertToMachine(IObject spfDataObject) {
            PulseMachine retValue = new PulseMachine();
            try {
                // For a null input, a machine with a null UID and a null hub list is returned.
                if (spfDataObject != null) {
                    retValue.PulseHubs = new List<PulseHub>();
                    retValue.UID = spfDataObject.UID;
                }
            } catch (Exception) {
                throw;
            }
            return retValue;
        }

        /// <summary>
        /// Create a PulseHub object from an SPF object
        /// </summary>
        /// <param name="spfDataObject">The SPF data object containing the hub information</param>
        /// <returns>A PulseHub object</returns>
        private PulseHub convertToHub(IObject spfDataObject) {
            PulseHub retValue = new PulseHub();
            try {
                if (spfDataObject != null) {
                    retValue.PulseSensors = new List<PulseSensor>();
                    retValue.UID = spfDataObject.IObject.UID;
                    retValue.Name = spfDataObject.Interfaces["IMMSPulseSensor"].Properties["RENVATECPulseHubId"].ToDisplayString();                            
                }
            } catch (Exception) {
                throw;
            }
            return retValue;
        }

        /// <summary>
        /// Create a PulseSensor object from an SPF object
        /// </summary>
        /// <param name="machineUID">The UID of the machine the hub the sensor will be associated with belongs in. Used for generating a unique sensor ID</param>
        /// <param name="spfDataObject">The SPF data object containing the sensor information</param>
        /// <returns>A PulseSensor object</returns>
        private PulseSensor convertToSensor(string machineUID, IObject spfDataObject) {
            PulseSensor retValue = new PulseSensor();
            try {
                if (spfDataObject != null) {
                    // The ID joins the machine UID and the object UID with "-", for example
                    // "M1-S9". With an empty machine UID it starts with "-".
                    retValue.ID = machineUID + "-" + spfDataObject.IObject.UID;
                    retValue.UID = spfDataObject.Interfaces["IMMSPulseSensor"].Properties["RENVATECPulseSensorId"].ToDisplayString();
                    retValue.Name = spfDataObject.Interfaces["IMMSPulseSensor"].Properties["RENVATECPulseSensorName"].ToDisplayString();
                    retValue.SensorType = spfDataObject.Interfaces["IMMSPulseSensor"].Properties["RENVATECPulseSensorType"].ToDisplayString();
                }
            } catch (Exception) {
                throw;
            }
            return retValue;
        }


        /// <summary>
        /// To find assigned hubs 
        /// </summary>
        /// <returns>List of PulseHubs assigned to data server.</returns>
        public IList<PulseHub> GetAllAssignedHubs() {
            try {
                List<PulseHub> retValue = new List<PulseHub>();
                // Sensors are grouped by hub ID no matter what order they come in, unlike the
                // grouping in GetHubSensorsForFactory.
                IDictionary<string, PulseHub> hubIdList = new Dictionary<string, PulseHub>();
                // "*" matches every sensor name, so every sensor object is loaded.
                string pattern = "*";
                IObjectEnumerator sensorEnum = _spfSession.GetObjectsByName(pattern, "IMMSPulseSensor").GetEnumerator();
                while (sensorEnum.MoveNext()) {
                    PulseHub hub = null;
                    IObject singleRevision = sensorEnum.Value;
                    string sensorName = singleRevision.Interfaces["IMMSPulseSensor"].Properties["RENVATECPulseHubId"].ToDisplayString();
                    PulseSensor ensor = convertToSensor(string.Empty, singleRevision.IObject);
                    if (hubIdList.ContainsKey(sensorName)) {
                        hubIdList[sensorName].PulseSensors.Add(ensor);
                    }
                    else {
                        hub = new PulseHub();
                        // The hub UID is built from the first sensor found for that hub ID, so it
                        // depends on the order of enumeration.
                        hub.UID = singleRevision.IObject.UID + "-" + sensorName;
                        hub.Name = sensorName;
                        hub.PulseSensors = new List<PulseSensor>();
                        hub.PulseSensors.Add(ensor);
                        hubIdList.Add(sensorName, hub);
                    }
                }
                // Dictionary order is not guaranteed, so callers should not rely on the order of
                // hubs.
                foreach (KeyValuePair<string, PulseHub> hb in hubIdList) {
                    retValue.Add(hb.Value);
                }

                return retValue;
            } catch (Exception) {
                throw;
            }
        }


        /// <summary>
        /// Create an sensor Xml node using the hub UID and the sensor 
        /// </summary>
        /// <param name="hubUID">The ID of the hub that the sensor has been assigned to</param>
        /// <param name="sensor">The sensor to use for generating the Xml</param>
        /// <returns>An Xml node ready for sending to the server</returns>
        private XmlNode convertToSensorNode(string hubUID, PulseSensor sensor) {
            XmlDocument doc = new XmlDocument();
            XmlElement sensorElement = doc.CreateElement("RENVATECPulseSensor");
            doc.AppendChild(sensorElement);
            XmlElement idocElement = doc.CreateElement("IObject");
            sensorElement.AppendChild(idocElement);
            // The object name is the hub UID and the sensor name joined with "-", for example
            // "H1-Temp".
            idocElement.SetAttribute("Name", hubUID + "-" + sensor.Name);
            XmlElement sensorInterfaceElement = doc.CreateElement("IMMSPulseSensor");
            sensorElement.AppendChild(sensorInterfaceElement);
            sensorInterfaceElement.SetAttribute("RENVATECPulseHubId", hubUID);
            sensorInterfaceElement.SetAttribute("RENVATECPulseSensorId", sensor.UID);
            sensorInterfaceElement.SetAttribute("RENVATECPulseSensorName", sensor.Name);
            sensorInterfaceElement.SetAttribute("RENVATECPulseSensorType", sensor.SensorType);

            // The element is returned still owned by its own temporary XmlDocument.
            return sensorElement;
        }
        
        #region Private methods

        /// <summary>
        /// This method will create a ServerRequest object
        /// </summary>
        /// <param name="i_MethodName">String of methods name</param>
        private void CreateRequest(string i_MethodName) {
            // Each call replaces the shared request, so one instance must not run two queries at
            // once.
            _serverRequest = _spfSession.CreateRequest(i_MethodName);
        }

        /// <summary>
        /// Add a new ServerRequest object. 
        /// </summary>
        /// <param name="i_QueryElement">String value of of the Element</param>
        /// <param name="i_QueryValue">String value of the query value</param>
        private void AddRequestElement(string i_QueryElement, string i_QueryValue) {
            _serverRequest.AddQueryElement(i_QueryElement, i_QueryValue);
        }

        /// <summary>
        /// This method will execute the current server request
        /// </summary>
        private void ExecuteRequest() {
            System.Type typeFromHandle = MethodBase.GetCurrentMethod().ReflectedType;
            string methodName = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (typeFromHandle != null) ? typeFromHandle.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);
            try {
                logger.LogEnter(methodName);
                _serverRequest.Execute();
                // Failures are checked before exceptions; for exceptions only the first one is
                // rethrown.
                if (_serverRequest.HasFailures()) {
                    throw _serverRequest.GetFailureException();
                }
                if (_serverRequest.HasExceptions()) {
                    throw (System.Exception) _serverRequest.GetExceptions()[0];
                }
                logger.LogExit(methodName);
            } catch (System.Exception exception) {
                // Only the message is logged here; the original exception is rethrown unchanged.
                logger.LogError(exception.Message, null);
                logger.LogExit(methodName);
                throw;
            }
        }

        #endregion Private methods
    }
}
