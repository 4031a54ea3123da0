/*
 * Exposes HTTP GET actions for machine calibration checks, program downloads and pushes, factory
 * refresh with pulse sensor states, machine and factory program lists, user role and factory
 * settings, and user lookups. Each action builds a log tag from the reflected type name and method
 * name and brackets its work with entry and exit logs. List and object arguments arrive as JSON
 * text in the query string and are turned into model lists by `JsonHelper.ToObject`. Errors are
 * handled in four ways depending on the action: re-throwing, a `BreezeQueryResult` with
 * `IsSuccess` false, a null return, or returning whatever value was already loaded.
 * `DownloadProgramFiles` calls `SaveBinaryFile` for each non-text URL, saving into a new folder
 * per call. `RefreshFactoryData` has to initialize the pulse services before it queries the data
 * server, the broker and the pulse service.
 */
namespace RENVATEC.Spa.Controllers
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Reflection;
    using System.Web;
    using System.Web.Http;
    using System.Collections.Generic;

    using RENVATEC.Data;
    using RENVATEC.Spa.Helper;
    using RENVATEC.Service.Interfaces;
    using RENVATECStrings.Properties;
    
    /// <summary>
    /// Breeze Controller
    /// </summary>
    public partial class BreezeController : ApiController
    {
        #region Action Method
        /// <summary>
        /// Checks if the machineUid has been assigned with calibrationtasks.
        /// </summary>
        /// <param name="machineUid">
        /// The machineUid.
        /// </param>
        /// <returns>
        /// True if tasks are available.
        /// </returns>
        [SessionActionFilter]   
        [HttpGet]
        public bool IsMachineCreatedCalibrationTask(string machineUid)
        {
            // The tag combines the type's full name, or an empty string if there is none, with the
            // method name, in the shared resource format.
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logName);
                // The boolean comes straight from the data service, and errors are re-thrown to
                // the client.
                var result = _renvatecDataService.IsMachineCreatedCalibrationTask(machineUid);
                logger.LogBreezeAPIExit(logName);
                return result;
            }
            catch (Exception exception)
            {
                logger.LogError(exception.Message, exception);
                logger.LogBreezeAPIExit(logName);
                throw;
            }
        }

        /// <summary>
        /// Downloads the program.
        /// </summary>
        /// <param name="programUID">
        /// The program UID.
        /// </param>
        /// <param name="machineUID">
        /// The machine UID.
        /// </param>
        /// <returns>
        /// Download result.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public String[] DownloadProgram(string programUID, string machineUID)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            // The result has four slots. Slot 0 holds "True" or "False", slot 1 a message, and
            // slots 2 and 3 the first two strings returned by the service. Unused slots stay
            // empty.
            var result = new[]
                {
                    string.Empty, string.Empty, string.Empty, string.Empty
                };
            try
            {
                logger.LogBreezeAPIEnter(logName);
                var downloadResult = _renvatecDataService.DownloadProgram(programUID, machineUID);
                // Success is recorded as soon as the service returns, before the returned list is
                // inspected.
                result[0] = "True";
                result[1] = "Download files successfully.";
                // Each slot is guarded by the list length. For example, a one-item list fills slot
                // 2 and leaves slot 3 empty.
                if (downloadResult != null && downloadResult.Count > 0)
                {
                    result[2] = downloadResult[0];
                }

                if (downloadResult != null && downloadResult.Count > 1)
                {
                    result[3] = downloadResult[1];
                }
            }
            catch (Exception ex)
            {
                // On failure slot 0 becomes "False" and slot 1 carries the exception message.
                // Slots 2 and 3 stay empty.
                logger.LogError(ex.Message, ex);
                result[0] = "False";
                result[1] = ex.Message;
            }

            // Both paths reach this single exit log, and the array is returned instead of an
            // exception.
            logger.LogBreezeAPIExit(logName);
            return result;
        }

        /// <summary>
        /// Downloads the program files.
        /// </summary>
        /// <param name="programUID">
        /// The program UID.
        /// </param>
        /// <returns>
        /// Download result.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public BreezeQueryResult DownloadProgramFiles(string programUID)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(logName);
                // The service returns the list of file URLs. It is added to below, so it must be a
                // mutable list.
                var downloadResult = _renvatecDataService.DownloadProgramFiles(programUID);
                // Each call maps a new GUID-named folder under ~/Uploads to a physical path, so
                // concurrent downloads do not share files.
                string uploadPath = System.Web.HttpContext.Current.Server.MapPath("~/Uploads/" + Guid.NewGuid().ToString() + "/");

                if (!Directory.Exists(uploadPath))
                {
                    Directory.CreateDirectory(uploadPath);
                }

                string filename = "";
                WebResponse myResponse = null;
                // The program is looked up with an empty version string. Only its picture fields
                // are used here.
                var program = _renvatecDataService.GetProgramData(programUID, "");

                // The picture URL is added to the download list only when a picture file name is
                // recorded.
                if (!string.IsNullOrEmpty(program.RENVATECProgramPictureFile))
                {
                    downloadResult.Add(program.RENVATECFilePictureURL);
                }
                
                foreach (string url in downloadResult)
                {
                    // The file name is the text after the last '/'. For example,
                    // ".../files/main.nc" gives "main.nc", and a URL ending in '/' gives an empty
                    // name and is skipped.
                    filename = url.Substring(url.LastIndexOf('/') + 1);
                    
                    if (!string.IsNullOrEmpty(filename))
                    {
                        // Each URL is fetched with a separate synchronous request.
                        myResponse = WebRequest.Create(url).GetResponse();

                        // Responses whose content type starts with "text/" (in any letter case)
                        // are closed without being saved. Only other content is written to disk.
                        if (!myResponse.ContentType.ToLower().StartsWith("text/"))
                        {
                            // A failed save closes the response and raises an `IOException`, which
                            // the catch block below turns into a failure result.
                            if (!SaveBinaryFile(myResponse, uploadPath + filename))
                            {
                                myResponse.Close();
                                throw new IOException("Failed to save file " + filename);
                            }
                        }

                        myResponse.Close();
                    }
                }

                result.IsSuccess = true;
                // On success the message carries the physical folder path where the files were
                // saved.
                result.Message = uploadPath;
            }
            catch (Exception ex)
            {
                // Any error, including a failed save, is logged and returned with its message.
                // Files already saved remain in the folder.
                logger.LogError(ex.Message, ex);
                result.IsSuccess = false;
                result.Message = ex.Message;
            }
            
            logger.LogBreezeAPIExit(logName);
            return result;
        }

        /// <summary>
        /// Saves the response content to a binary file.
        /// </summary>
        /// <param name="response">
        /// The web response.
        /// </param>
        /// <param name="fileName">
        /// The target file name.
        /// </param>
        /// <returns>
        /// True if success, false otherwise.
        /// </returns>
        private bool SaveBinaryFile(WebResponse response, string fileName)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            bool result = true;
            // The file is copied in 1 KB chunks, so the whole response is never held in memory.
            byte[] buffer = new byte[1024];
            try
            {
                logger.LogBreezeAPIEnter(logName);
                // An existing file of the same name is deleted before it is written again.
                if (File.Exists(fileName))
                {
                    File.Delete(fileName);
                }

                // Both streams are disposed by the `using` blocks even on error. The `WebResponse`
                // itself is left for the caller to close.
                using (Stream responseStream = response.GetResponseStream())
                using (Stream fileStream = File.Create(fileName))
                {
                    int bytesRead;
                    // `Read` returns 0 only at end of stream. Each chunk is written with the count
                    // actually read, so a short final chunk is not padded.
                    while ((bytesRead = responseStream.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        fileStream.Write(buffer, 0, bytesRead);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and reported as `false` instead of thrown, which lets the
                // caller decide whether to abort.
                logger.LogError(ex.Message, ex);
                result = false;
            }

            logger.LogBreezeAPIExit(logName);
            return result;
        }
        
        /// <summary>
        /// Pushes the programs.
        /// </summary>
        /// <returns>
        /// Push result.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public BreezeQueryResult PushPrograms()
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(logName);
                // This passes `true` with no program UID, while `PushProgram` passes `false` and a
                // single UID to the same service call.
                _renvatecDataService.RunProgramDownloadTask(true, null);
                result.IsSuccess = true;
                // The message text is fixed and not localized, unlike the resource-based messages
                // in other actions.
                result.Message = "The routines were successfully pushed.";
                logger.LogBreezeAPIExit(logName);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                result.IsSuccess = false;
                result.Message = ex.Message;
                logger.LogBreezeAPIExit(logName);
                return result;
            }
        }

        /// <summary>
        /// Pushes the program.
        /// </summary>
        /// <param name="programUID">
        /// The program UID.
        /// </param>
        /// <returns>
        /// Push result.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public BreezeQueryResult PushProgram(string programUID)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(logName);
                // Only the given program UID is passed, with `false` as the first flag.
                _renvatecDataService.RunProgramDownloadTask(false, programUID);
                result.IsSuccess = true;
                result.Message = "The routine is successfully pushed.";
                logger.LogBreezeAPIExit(logName);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                result.IsSuccess = false;
                result.Message = ex.Message;
                logger.LogBreezeAPIExit(logName);
                return result;
            }
        }
        
        /// <summary>
        /// Refreshes the factory data.
        /// </summary>
        /// <param name="factoryUID">
        /// The factory UID.
        /// </param>
        /// <returns>
        /// RENVATECFactory Data.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public RENVATECFactory RefreshFactoryData(string factoryUID,bool isRefreshStatus)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            // The factory is declared outside the try block so the catch block can return whatever
            // was loaded before the error.
            RENVATECFactory factory = null;

            try
            {
                logger.LogBreezeAPIEnter(logName);
                factory = _renvatecDataService.RefreshFactoryData(factoryUID, isRefreshStatus);

                // Without a status refresh, the service's factory is returned as is and no pulse
                // services are touched.
                if (!isRefreshStatus)
                {
                    logger.LogBreezeAPIExit(logName);
                    return factory;
                }

                // The pulse services must be initialized before the data server, broker and pulse
                // service are used below.
                this.InitializePulseServices();
                // Hub data for all of the factory's machines is fetched in one call and then
                // matched to each machine by UID.
                var machineHubsPulse = this.serviceDataServer.GetMachineHubs(factory.RENVATECMachines);

                foreach (RENVATECMachine machine in factory.RENVATECMachines)
                {
                    // The flag is cleared first, so a machine with no matching hub ends up marked
                    // as having no pulse data.
                    machine.HasPulseData = false;

                    var machineHubPulse = machineHubsPulse.FirstOrDefault(x => x.UID == machine.UID);
                    if (machineHubPulse != null)
                    {
                        machine.HasPulseData = true;
                        machine.PulseHubs = machineHubPulse.PulseHubs;

                        // get selected pulse sensors and get the current value
                        var pulseSensors = new List<PulseSensor>();
                        // Sensors from all of the machine's hubs are collected so their states can
                        // be fetched in a single broker call.
                        foreach (var pulseHub in machine.PulseHubs)
                        {
                            pulseSensors.AddRange(pulseHub.PulseSensors);
                        }


                        // Only sensors the broker reports as selected are added, and they are
                        // appended to the machine's existing `PulseSensors` list.
                        foreach (var sensor in this.servicePulseBroker.GetSensorStates(pulseSensors))
                        {
                            if (sensor.IsSelected)
                            {
                                machine.PulseSensors.Add(sensor);
                            }
                        }

                        // Type states are computed from the selected sensors gathered just above.
                        machine.PulseTypeStates = this.servicePulse.GetMachineSensorStates(machine.PulseSensors);
                    }
                }

                logger.LogBreezeAPIExit(logName);
                return factory;
            }
            catch (Exception ex)
            {
                // On error the factory is still returned. It is null if the first service call
                // failed, or partly updated if the pulse steps failed.
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(logName);
                return factory;
            }
        }
        
        /// <summary>
        /// Gets the machine data.
        /// </summary>
        /// <param name="factoryUID">
        /// The factory UID.
        /// </param>
        /// <param name="machineUID">
        /// The machine UID.
        /// </param>
        /// <returns>
        /// The Machine data.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECProgram> GetMachineData(string factoryUID, string machineUID)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(logName);
                var machine = this._renvatecDataService.GetMachineData(factoryUID, machineUID);
                // A missing machine, or one with no program relations, yields null rather than an
                // empty list.
                if (machine == null || machine.RENVATECMachineProgramRels == null || machine.RENVATECMachineProgramRels.Count == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null machine or ProgramRels.");
                    logger.LogBreezeAPIExit(logName);
                    return null;
                }

                // Programs are reached through the machine's relations and ordered by name, then
                // by version number.
                var programs = machine.RENVATECMachineProgramRels.Select(p => p.RENVATECProgram).OrderBy(p => p.Name).ThenBy(p => p.VersionNumber).ToList();
                logger.LogBreezeAPIExit(logName);
                return programs.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(logName);
                throw;
            }
        }

        /// <summary>
        /// Gets the machines data.
        /// </summary>
        /// <param name="factoryUID">
        /// The factory UID.
        /// </param>
        /// <param name="machinesJson">
        /// The machines json.
        /// </param>
        /// <returns>
        /// The programs.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECProgram> GetMachinesData(string factoryUID, string machinesJson)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logName);
                List<RENVATECProgram> programs = new List<RENVATECProgram>();
                // The JSON must deserialize to a list of machines. Only each machine's `UID` is
                // used.
                var machines = JsonHelper.ToObject<List<RENVATECMachine>>(machinesJson);
                machines.ForEach(p =>
                    {
                        // Machines the service cannot find are skipped without an error.
                        var machineInfo = this._renvatecDataService.GetMachineData(factoryUID, p.UID);
                        if (machineInfo != null)
                        {
                            machineInfo.RENVATECMachineProgramRels.Select(r => r.RENVATECProgram).ToList().ForEach(
                                r =>
                                {
                                    // Programs are de-duplicated by UID across all machines, and
                                    // the first occurrence is kept.
                                    if (programs.FirstOrDefault(w => w.UID == r.UID) == null)
                                    {
                                        programs.Add(r);
                                    }
                                });
                        }
                    });

                logger.LogBreezeAPIExit(logName);
                // The combined list is sorted by name only, with no version ordering as a
                // tiebreaker.
                return programs.OrderBy(p => p.Name).AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(logName);
                throw;
            }
        }
        
        /// <summary>
        /// Gets the factory programs.
        /// </summary>
        /// <param name="factoryUID">
        /// The factory UID.
        /// </param>
        /// <param name="displayCount">
        /// The display count.
        /// </param>
        /// <param name="pageIndex">
        /// Index of the page.
        /// </param>
        /// <param name="keyword">
        /// The keyword.
        /// </param>
        /// <param name="isCacheData">
        /// The is cache data.
        /// </param>
        /// <returns>
        /// The queryable result.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECProgram> GetFactoryPrograms(string factoryUID, int displayCount, int pageIndex, string keyword, bool isCacheData = false)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(logName);
                // `isCacheData` is forwarded so the service can choose cached data. It defaults to
                // false when the query string omits it.
                var programsData = this._renvatecDataService.GetFactoryPrograms(factoryUID, isCacheData);
                if (programsData == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory programs.");
                    logger.LogBreezeAPIExit(logName);
                    return null;
                }
                
                // Sorting by name and then version happens before filtering and paging, so page
                // contents stay stable between calls.
                var programs = programsData.OrderBy(p => p.Name).ThenBy(p => p.VersionNumber).ToList();
                if (programs.Count == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] Factory program count is 0.");
                    logger.LogBreezeAPIExit(logName);
                    return null;
                }

                // A page index below 1 returns the whole sorted list. In that case the keyword
                // filter is not applied and no count is set in `Note`.
                if (pageIndex < 1)
                {
                    logger.LogInfo("[LOG INFO RETURN] Page index < 1.");
                    logger.LogBreezeAPIExit(logName);
                    return programs.AsQueryable();
                }

                if (!string.IsNullOrEmpty(keyword))
                {
                    // The keyword matches any part of the program name, ignoring case.
                    programs = programs.Where(p => p.Name.IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0).ToList();
                }

                // Selects the list positions from (pageIndex-1)*displayCount up to but not
                // including pageIndex*displayCount. For example, pageIndex 3 with displayCount 20
                // keeps positions 40 to 59, and a display count of 0 keeps none.
                var programResults = programs.Where(p => programs.IndexOf(p) >= (pageIndex - 1) * displayCount && programs.IndexOf(p) < pageIndex * displayCount).ToList();
                if (programResults.Count > 0)
                {
                    // The first row's `Note` carries the total number of matching programs, not a
                    // page count as in the workflow report.
                    programResults[0].Note = programs.Count.ToString();
                    logger.LogBreezeAPIExit(logName);
                    return programResults.AsQueryable();
                }

                logger.LogInfo("[LOG INFO RETURN] No factory program results.");
                logger.LogBreezeAPIExit(logName);
                return null;
            }
            catch (Exception ex)
            {
                // Errors are logged and answered with null, the same value the client gets when
                // there is no data.
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(logName);
                return null;
            }
        }

        /// <summary>
        /// Saves the user factory restrict.
        /// </summary>
        /// <param name="userUID">
        /// The user UID.
        /// </param>
        /// <param name="facotoriesJson">
        /// The facotories json.
        /// </param>
        /// <returns>
        /// True if success, false otherwise.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public BreezeQueryResult SaveUserFactoryRestrict(string userUID, string facotoriesJson)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(logName);
                // The factories arrive as JSON text in the query string.
                var factories = JsonHelper.ToObject<List<RENVATECFactory>>(facotoriesJson);
                // If the JSON yields null, nothing is saved, but the action still reports success.
                if (factories != null)
                {
                    this._renvatecDataService.SetUserFactoryRestrict(userUID, factories);
                }
                
                result.IsSuccess = true;
                // The session culture is set before the localized confirmation text is read.
                RENVATECApplication.Current.SetCurrentLanguage(System.Web.HttpContext.Current.Session["UICulture"] as string);
                result.Message = Resources.Controller_SaveUserFactoryRestrict;
                logger.LogBreezeAPIExit(logName);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                result.IsSuccess = false;
                result.Message = ex.Message;
                logger.LogBreezeAPIExit(logName);
                return result;
            }
        }

        /// <summary>
        /// Gets the program data.
        /// </summary>
        /// <param name="programUidOrName">
        /// The program uid or name.
        /// </param>
        /// <param name="programVersion">
        /// The program version.
        /// </param>
        /// <returns>
        /// The program instance.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public RENVATECProgram GetProgramData(string programUidOrName, string programVersion)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logName);
                // The identifier may be a UID or a name. Interpreting it, together with the
                // version, is left to the service.
                var result = this._renvatecDataService.GetProgramData(programUidOrName, programVersion);

                logger.LogBreezeAPIExit(logName);

                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(logName);
                throw;
            }
        }

        /// <summary>
        /// Sets the program data.
        /// </summary>
        /// <param name="programUID">
        /// The program UID.
        /// </param>
        /// <param name="programsFilesJson">
        /// The programs files json.
        /// </param>
        /// <param name="restoreFilesJson">
        /// The restore files json.
        /// </param>
        /// <param name="facotoriesJson">
        /// The facotories json.
        /// </param>
        /// <returns>
        /// True if success. False otherwise.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public BreezeQueryResult SetProgramData(string programUID, string programsFilesJson, string restoreFilesJson, string facotoriesJson)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(logName);
                // All three lists are deserialized before any save. A JSON error in any of them
                // fails the whole call with nothing passed to the service.
                var programFiles = JsonHelper.ToObject<List<RENVATECFile>>(programsFilesJson);
                var restoreFiles = JsonHelper.ToObject<List<RENVATECFile>>(restoreFilesJson);
                var factories = JsonHelper.ToObject<List<RENVATECFactory>>(facotoriesJson);
                this._renvatecDataService.SetProgramData(programUID, programFiles, restoreFiles, factories);
                
                result.IsSuccess = true;
                // The success message is fixed text, not a resource string.
                result.Message = "Upload program files successfully!";
                logger.LogBreezeAPIExit(logName);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                result.IsSuccess = false;
                result.Message = ex.Message;
                logger.LogBreezeAPIExit(logName);
                return result;
            }
        }

        /// <summary>
        /// Saves the user RENVATEC role.
        /// </summary>
        /// <param name="userUid">
        /// The user UID.
        /// </param>
        /// <param name="renvatecRoleJson">
        /// The RENVATEC role json.
        /// </param>
        /// <returns>
        /// True if success. False otherwise.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public BreezeQueryResult SaveUserRENVATECRole(string userUid, string renvatecRoleJson)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(logName);
                // The JSON must deserialize to a list of roles. That list, null included, is
                // handed to the service unchanged.
                var role = JsonHelper.ToObject<List<RENVATECRole>>(renvatecRoleJson);
                this._renvatecDataService.SetUserRoles(userUid, role);
                result.IsSuccess = true;
                // The culture is applied before the localized role-save message is read.
                RENVATECApplication.Current.SetCurrentLanguage(System.Web.HttpContext.Current.Session["UICulture"] as string);
                result.Message = Resources.Controller_SaveUserInspctRole;
                logger.LogBreezeAPIExit(logName);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                result.IsSuccess = false;
                result.Message = ex.Message;
                logger.LogBreezeAPIExit(logName);
                return result;
            }
        }

        /// <summary>
        /// Gets the users.
        /// </summary>
        /// <returns>
        /// The queryable users.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECUser> GetUsers()
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logName);
                var users = this._renvatecDataService.GetUsers();
                var currentUser = this.GetCurrentUser();
                // The entry for the signed-in user is found by exact `SPFLoginName` equality.
                var user = users.FirstOrDefault(p => p.SPFLoginName == currentUser.SPFLoginName);
                if (user != null && currentUser != null)
                {
                    // Only that user's entry receives the permissions of the session user. All
                    // other users are returned as loaded.
                    user.Permissions = currentUser.Permissions;
                }

                logger.LogBreezeAPIExit(logName);
                return users == null ? null : users.AsQueryable();
            }
            catch (Exception ex)
            {
                // Errors are logged and answered with null instead of being re-thrown.
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(logName);
                return null;
            }
        }

        /// <summary>
        /// Gets the users by role.
        /// </summary>
        /// <param name="roleName">
        /// Name of the role.
        /// </param>
        /// <returns>
        /// The queryable users.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECUser> GetUsersByRole(string roleName)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logName);
                var result = this._renvatecDataService.GetUsersByRole(roleName);
                logger.LogBreezeAPIExit(logName);

                // A null result from the service is passed through as null.
                return result == null ? null : result.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(logName);
                return null;
            }
        }


        /// <summary>
        /// Gets the users by user roles.
        /// </summary>
        /// <param name="userRoles">
        /// The user roles.
        /// </param>
        /// <returns>
        /// The users.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECUser> GetUsersByUserRoles(string userRoles)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logName);
                var result = new List<RENVATECUser>();
                // A null or empty input returns an empty list rather than null.
                if (string.IsNullOrEmpty(userRoles))
                {
                    return result.AsQueryable();
                }

                // The input is a comma-separated list. A token starting with "*" names a role, and
                // any other token names a user. For example, "*RoleA, userA, userA" adds the
                // members of RoleA and then userA once.
                var userRolesSplit = userRoles.Split(',');
                var userNames = new List<string>();
                foreach (string userRole in userRolesSplit)
                {
                    string tempUserRole = userRole.Trim();
                    // Tokens that are blank after trimming, such as the gap in "a,,b", are
                    // skipped.
                    if (tempUserRole.Length == 0)
                    {
                        continue;
                    }

                    if (tempUserRole.Substring(0, 1) == "*")
                    {
                        // The role name is the token without its leading "*", and each member is
                        // added unless `result` already contains it.
                        foreach (var user in this._renvatecDataService.GetUsersByRole(tempUserRole.Substring(1)))
                        {
                            if (user != null && !result.Contains(user))
                            {
                                result.Add(user);
                            }
                        }

                        continue;
                    }

                    // User names are de-duplicated here and resolved only after all role tokens
                    // have been processed.
                    if (!userNames.Contains(tempUserRole))
                    {
                        userNames.Add(tempUserRole);
                    }
                }

                // Named users are appended after the role members, in the order they first
                // appeared. Users already added through a role are not repeated.
                foreach (string userName in userNames)
                {
                    var user = this._renvatecDataService.GetUserByName(userName);
                    if (user != null && !result.Contains(user))
                    {
                        result.Add(user);
                    }
                }

                logger.LogBreezeAPIExit(logName);
                return result.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(logName);
                return null;
            }
        }

        /// <summary>
        /// Gets the user data.
        /// </summary>
        /// <param name="userUidOrName">
        /// The user uid or name.
        /// </param>
        /// <returns>
        /// The user instance.
        /// </returns>
        [SessionActionFilter]
        [HttpGet]
        public RENVATECUser GetUserData(string userUidOrName)
        {
            string logName = string.Format(
                Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(logName);
                var result = this._renvatecDataService.GetUserData(userUidOrName);
                var currentUser = this.GetCurrentUser();
                // The login names are compared case-insensitively under the current culture.
                // Permissions are copied only when the requested user is the signed-in user.
                if (result != null && currentUser != null && string.Equals(result.SPFLoginName, currentUser.SPFLoginName, StringComparison.CurrentCultureIgnoreCase))
                {
                    result.Permissions = currentUser.Permissions;
                }

                logger.LogBreezeAPIExit(logName);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(logName);
                throw;
            }
        }

        #endregion Action Method
    }
}
