/*
 * Web API controller that serves a single-page client through a Breeze-style endpoint: localized
 * UI strings, help links, app settings, login and logout, build information, custom tabs,
 * directory deletion, a verification code image, and factory, machine and program data. Nearly
 * every action formats a method tag, logs entry, calls an injected service or reads a file, logs
 * exit, and on failure logs the error and then returns null, false, a failure object or rethrows,
 * depending on the action. All factory, machine, program and login calls go through the injected
 * data service, and saves go through a repository built on that same service. Login stores the
 * requested culture and the user in ASP.NET session state, and Logout later reads the culture back
 * and tears down the session and service connections.
 */
using System;
using System.Linq;
using System.Web.Http;
using Breeze.WebApi;
using System.Globalization;
using System.Resources;
using System.Collections;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using System.Net.Http;
using System.Net;
using System.Xml.Linq;
using System.Reflection;
using System.Xml;
using RENVATEC.Data;
using RENVATEC.Service;
using System.IO;
using RENVATEC.Service.Interfaces;
using System.Web;
using System.Net.Mail;
using RENVATEC.Service.Breeze;
using RENVATEC.Data.Interfaces;
using RENVATEC.Unity.Attributes;
using RENVATECStrings.Properties;

namespace RENVATEC.Spa.Controllers
{
    [IoC(Lifetime = IocLifetime.ContainerControlled), BreezeController]
    public partial class BreezeController : ApiController
    {
        
        #region Global variables

        /// <summary>
        /// Data service behind login, logout and every factory, machine and program endpoint; it is
        /// also wrapped by the repository below.
        /// </summary>
        readonly IMMSDataService _renvatecDataService;
        /// <summary>
        /// Built in the constructor over the same data service, so saves and direct service calls
        /// share one backend; only SaveChanges goes through it.
        /// </summary>
        private readonly DataRepository _dataRepository;
        /// <summary>
        /// Disconnected on Logout.
        /// </summary>
        readonly IQDASService serviceQDAS;
        readonly ISPFService serviceSPF;
        /// <summary>
        /// Closed on Logout, after the QDAS disconnect.
        /// </summary>
        readonly IDataServerService serviceDataServer;
        readonly IPulseService servicePulse;
        readonly IPulseBrokerService servicePulseBroker;

        private string UiCultureString = "en";

        /// <summary>
        /// Created here rather than injected, so each controller instance gets its own logger.
        /// </summary>
        private readonly RENVATECLogger logger;

        #endregion
        /// <summary>
        /// Services come from the container; the logger and the repository are built here, so they
        /// live exactly as long as this controller instance.
        /// </summary>
        public BreezeController(IMMSDataService renvatecDataService,
                        IQDASService serviceQdas,
            ISPFService serviceSPF,
                        IDataServerService serviceDataServer,
                        IPulseService servicePulse,
                        IPulseBrokerService servicePulseBroker)
        {
            logger = new RENVATECLogger();
            this._renvatecDataService = renvatecDataService;
            _dataRepository = new DataRepository(renvatecDataService);
            this.serviceQDAS = serviceQdas;
            this.serviceSPF = serviceSPF;
            this.serviceDataServer = serviceDataServer;
            this.servicePulse = servicePulse;
            this.servicePulseBroker = servicePulseBroker;
        }

        #region Controller Methods

        /// <summary>
        /// Returns every resource string for the requested culture as a key-to-text dictionary,
        /// with English filling any key the culture's set lacks. For example, a German set missing
        /// "Save" gets the English "Save" text added. An unknown or null culture name makes the
        /// CultureInfo constructor throw, which is logged and yields null.
        /// </summary>
        [HttpGet]
        public dynamic GetResoureceStrings(string languageName)
        {
            try
            {
                // With tryParents true, a culture with no satellite resources falls back along its
                // parent chain, so a set is still returned; only the entries of that one set are
                // enumerated, not the whole chain.
                ResourceSet rs = RENVATECStrings.Properties.Resources.ResourceManager.GetResourceSet(new CultureInfo(languageName), true, true);
                ResourceSet enrs = RENVATECStrings.Properties.Resources.ResourceManager.GetResourceSet(new CultureInfo("en"), true, true);
                Dictionary<string, string> dic = new Dictionary<string, string>();
                Dictionary<string, string> endic = new Dictionary<string, string>();
                foreach (DictionaryEntry d in rs)
                {
                    dic.Add(d.Key.ToString(), d.Value.ToString());
                }
                foreach (DictionaryEntry enres in enrs)
                {
                    endic.Add(enres.Key.ToString(), enres.Value.ToString());
                }
                // English keys are merged only where the requested set has no entry, so a
                // translated value is never overwritten.
                foreach (string key in endic.Keys)
                {
                    if (!dic.ContainsKey(key))
                    {
                        dic.Add(key, endic[key]);
                    }
                }
                // Key lookup uses the default case-sensitive comparer, so keys differing only in
                // case stay separate entries.
                return dic;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                return null;
            }
        }

        /// <summary>
        /// Reads the help alias XML and turns each alias element into a name/link pair. Two folder
        /// locations are tried in order; if neither file exists the result is null, not an empty
        /// list. Any parse error, a root other than aliaslist, or an alias lacking a name or link
        /// attribute throws inside the try, so the whole call returns null rather than a partial
        /// list.
        /// </summary>
        [HttpGet]
        public IQueryable<HelperNameLink> GetHelpNameLinks()
        {
            // Tag used in every entry and exit log line: the resource format string filled with
            // the declaring type's full name, or an empty string if there is none, and the method
            // name.
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                IList<HelperNameLink> lst = new List<HelperNameLink>();

                // MapPath depends on HttpContext.Current, so this works only inside a live
                // request.
                var aliFile = System.Web.HttpContext.Current.Server.MapPath("~/HelpFile/LanreFen SMART Quality.ali");
                if (!File.Exists(aliFile))
                {
                    aliFile = System.Web.HttpContext.Current.Server.MapPath("~/HelpFile/RENVATEC Web/RENVATEC Web/LanreFen SMART Quality.ali");
                    if (!File.Exists(aliFile))
                    {
                        logger.LogBreezeAPIExit(methodNameBase);
                        logger.LogInfo("[LOG INFO RETURN] File '~/HelpFile/LanreFen SMART Quality.ali' does not exist.");
                        return null;
                    }
                }

                XDocument xmlDoc = new XDocument();
                xmlDoc = XDocument.Load(aliFile);

                #region Converts xml file to HelperObject list.
                // Descendants finds alias elements at any depth under the root, not only direct
                // children.
                var nm = from myTarget in xmlDoc.Element("aliaslist").Descendants("alias") select myTarget;
                foreach (var e in nm)
                {
                    var hlp = new HelperNameLink();
                    hlp.Name = e.Attribute("name").Value;
                    hlp.Link = e.Attribute("link").Value;
                    lst.Add(hlp);
                }
                #endregion

                logger.LogBreezeAPIExit(methodNameBase);

                return lst.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                return null;
            }
        }

        /// <summary>
        /// Applies a Breeze save bundle through the repository. A SmartQualityException is logged
        /// by message only and rethrown unchanged, so its text reaches the client. Any other
        /// exception is logged in full and replaced by a new exception carrying only the localized
        /// save-failure text, so internal details stay in the log.
        /// </summary>
        [SessionActionFilter]
        [HttpPost]
        public SaveResult SaveChanges(JObject saveBundle)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

        try
        {
            logger.LogBreezeAPIEnter(methodNameBase);

            SaveResult result = _dataRepository.SaveChanges(saveBundle);
            
            logger.LogBreezeAPIExit(methodNameBase);
            return result;
        }
        catch (SmartQualityException smex)
        {
            logger.LogError(smex.Message, null);
            logger.LogBreezeAPIExit(methodNameBase);
            // A bare throw keeps the original stack trace.
            throw;
        }
        catch (Exception ex)
        {
            logger.LogError(RENVATECStrings.Properties.Resources.Client_SaveFailure, ex);
            logger.LogBreezeAPIExit(methodNameBase);
            // The original exception is not attached as an inner exception; its details exist only
            // in the log entry written above.
            throw new Exception(RENVATECStrings.Properties.Resources.Client_SaveFailure);
        }
        }

        /// <summary>
        /// Returns the app setting for the key; errors are logged and rethrown instead of being
        /// turned into a value.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public dynamic GetConfig(string key)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);
                string value = Spa.Helper.AppSettings.GetAppSetting(key);
                logger.LogBreezeAPIExit(methodNameBase);
                return value;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                throw;
            }
        }

        /// <summary>
        /// Stores the setting and reports only success as true or failure as false; the error text
        /// goes to the log, not the caller.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public bool WriteConfig(string key, string val)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);
                Spa.Helper.AppSettings.SetAppSetting(key, val);
                logger.LogBreezeAPIExit(methodNameBase);
        return true;
            }
            catch (Exception ex)
        {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                return false;
            }
        }

        /// <summary>
        /// Signs a user in and returns a user object in every case; failure is signalled by an
        /// empty SPFLoginName and a Note holding the reason, never by an exception. On success the
        /// login time is stamped in UTC, permissions are loaded from the data service, and the user
        /// is placed in the session object.
        /// </summary>
        [HttpGet]
        public RENVATECUser Login(string userName, string password, bool isDomainAccount, string languageName)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                // Stored first so the failure branch below can localize its message with the
                // culture the client asked for.
                HttpContext.Current.Session["UICulture"] = languageName;
                var parameter = CreateRENVATECParameter(userName, password, isDomainAccount, languageName);
                // A null return from the service means the credentials were not accepted.
                RENVATECUser loginUser = _renvatecDataService.Login(parameter);

                if (loginUser == null)
                {
                    loginUser = new RENVATECUser { SPFLoginName = "" };
                    // The current language is set from the stored culture before the localized
                    // failure text is read from resources.
                    RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                    loginUser.Note = RENVATECStrings.Properties.Resources.Controller_LoginFailed;

                    logger.LogInfo("[LOG INFO RETURN] Login user not found.");
                    logger.LogBreezeAPIExit(methodNameBase);

                    return loginUser;
                }

                loginUser.LoginTime = DateTime.UtcNow;
                // Permissions are fetched only after the service has accepted the login.
                loginUser.Permissions = _renvatecDataService.GetLoginUserPermissions();

            // The session object must already exist under this key; the as-cast yields null if it
            // is missing or of another type, and the next line then throws, which the catch below
            // turns into a failed-login user carrying that message.
            var su = (System.Web.HttpContext.Current.Session["SmartQualitySession"] as SessionObject);
            su.Licensed = true;
            su.SPFuser = loginUser;

            logger.LogBreezeAPIExit(methodNameBase);

            return loginUser;
            }
            catch (Exception ex)
        {
                logger.LogError(ex.Message, ex);
                // Errors produce the same shape as a rejected login, with the exception message in
                // Note, so callers check one pattern.
                var loginUser = new RENVATECUser { SPFLoginName = "" };
                loginUser.Note = ex.Message;
                logger.LogBreezeAPIExit(methodNameBase);
                return loginUser;
            }
        }

        /// <summary>
        /// Resolves the client's request host value through DNS to a host name. An empty host value
        /// is returned as is, and a DNS lookup failure returns an empty string, so login continues
        /// with no host name instead of failing.
        /// </summary>
        private string GetHostName()
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);
                var hostAddress = System.Web.HttpContext.Current.Request.UserHostName;
            System.Net.IPHostEntry hostName = null;
            if (!string.IsNullOrEmpty(hostAddress))
            {
                hostName = System.Net.Dns.GetHostEntry(hostAddress);
            }
            if (hostName != null)
            {
                // Replaces the raw request value, often a numeric address, with the resolved name.
                hostAddress = hostName.HostName;
            }
                logger.LogBreezeAPIExit(methodNameBase);
                return hostAddress;
            }
            catch (Exception ex)
        {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                return string.Empty;
            }
        }

        /// <summary>
        /// Builds the login parameters from the user's input, server and vault locations in app
        /// settings, and the client's resolved host name. The password is passed through
        /// UnboxingJSString before being stored. Any exception is logged and null is returned, and
        /// Login passes that result straight to the data service.
        /// </summary>
        private RENVATECParameters CreateRENVATECParameter(string userName, string password, bool isDomainAccount, string culture)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                RENVATECParameters parameter = new RENVATECParameters
                {
                    UserName = userName,
                    Password = RENVATECApplication.UnboxingJSString(password),
                    ServerName = Spa.Helper.AppSettings.GetAppSetting("ServerName"),
                    VaultPath = Spa.Helper.AppSettings.GetAppSetting("VaultPath"),
                    FileServerName = Spa.Helper.AppSettings.GetAppSetting("FileServerName"),
                    SiteName = Spa.Helper.AppSettings.GetAppSetting("SiteName"),
                    FileSiteName = Spa.Helper.AppSettings.GetAppSetting("FileSiteName"),
                    DebugLevel = Spa.Helper.AppSettings.GetAppSetting("DebugLevel"),
                    DebugLogDirectory = Spa.Helper.AppSettings.GetAppSetting("DebugLogDirectory"),
                    HostName = this.GetHostName(),
                    IsDomainAccount = isDomainAccount,
                    Culture = culture
                };

                logger.LogBreezeAPIExit(methodNameBase);

                return parameter;
            }
            catch (Exception ex)
        {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                return null;
            }
        }

        /// <summary>
        /// Ends the session and returns a two-element array: "True" or "False", then a localized
        /// logout message or the exception text. Steps run in a fixed order: session abandon, data
        /// service logout, QDAS disconnect, data server close; if one throws, the later ones are
        /// skipped. The exit log line is written after the try/catch, so both paths record it.
        /// </summary>
        [HttpGet]
        public string[] Logout()
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            var returnValue = new string[2];
            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                // Abandon removes the session only at the end of the request, which is why
                // UICulture can still be read a few lines below.
                HttpContext.Current.Session.Abandon();
                _renvatecDataService.LogOut();
                serviceQDAS.Disconnect();
                serviceDataServer.close();

                returnValue[0] = "True";
                RENVATECApplication.Current.SetCurrentLanguage(HttpContext.Current.Session["UICulture"] as string);
                returnValue[1] = RENVATECStrings.Properties.Resources.Controller_Logout;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                returnValue[0] = "False";
                returnValue[1] = ex.Message;
            }
            logger.LogBreezeAPIExit(methodNameBase);
            return returnValue;
        }

        [HttpGet]
        public string GetRENVATECInitialData()
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null
                    ? MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                string appVersion = RENVATEC.RENVATECAssemblyInfo.GetObj().GetAppVersion();
                string appDate = RENVATEC.RENVATECAssemblyInfo.GetObj().EntryAssemblyAttrib("builddate");
                string appBuild = VersionInfo.BuildNumber.ToString();
                string rev = VersionInfo.MercurialRevision;
                string copyrightInfo = RENVATECAssemblyInfo.GetObj().EntryAssemblyAttrib("copyright");

                bool isdomain = false;
                System.Security.Principal.WindowsIdentity user = null;
                try { user = System.Web.HttpContext.Current.Request.LogonUserIdentity; }
                catch (NotImplementedException) { } // Mono's ASP.NET has no Windows logon: not a domain account
                if (user != null)
                {
                    // A domain account is reported only when the request's Windows identity is
                    // authenticated and not anonymous; with anonymous site access this is False.
                    isdomain = user.IsAuthenticated && !user.IsAnonymous;
                }
                string returnStr = appVersion + "," + appDate + "," + appBuild + "," + rev + "," + copyrightInfo +
                                   "," + isdomain.ToString();
                
                logger.LogBreezeAPIExit(methodNameBase);

                return returnStr;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                
                logger.LogBreezeAPIExit(methodNameBase);

                return "";
            }
        }

        /// <summary>
        /// Reads custom tab definitions from the server settings XML. A missing file gives an empty
        /// list, while any error during reading gives null. Each child of ServerSettings/CustomTabs
        /// becomes a page only if its name, url and title attributes are all non-empty; incomplete
        /// entries are skipped silently.
        /// </summary>
        [HttpGet]
        public IQueryable<CustomPage> GetCustomPages()
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null
                    ? MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                List<CustomPage> customTabList = new List<CustomPage>();
                string settingfile = System.Web.HttpContext.Current.Server.MapPath("~/Settings/") + "ServerSettings.xml";

                if (!File.Exists(settingfile))
                {
                    logger.LogInfo("[LOG INFO RETURN] File '~/Settings/ServerSettings.xml' does not exist");
                    logger.LogBreezeAPIExit(methodNameBase);
                    return customTabList.AsQueryable();
                }

                XmlDocument document = new XmlDocument();
                // With no resolver, external DTDs and entities referenced by the file are not
                // fetched while loading.
                document.XmlResolver = null;
                document.Load(System.Web.HttpContext.Current.Server.MapPath("~/Settings/") + "ServerSettings.xml");
                XmlNode root = document.SelectSingleNode("ServerSettings");
                if (root != null)
                {
                    XmlNode el = root.SelectSingleNode("CustomTabs");
                    if (el != null)
                    {
                        XmlNodeList xmlNodeList = el.ChildNodes;
                        if (xmlNodeList != null && xmlNodeList.Count > 0)
                        {
                            for (int i = 0; i < xmlNodeList.Count; i++)
                            {
                                // Every child node must be an element; a comment or text node
                                // makes this cast throw, and the whole call then returns null.
                                XmlElement el1 = (XmlElement)xmlNodeList[i];
                                CustomPage newCustomPage = new CustomPage();
                                newCustomPage.Name = el1.GetAttribute("name");
                                newCustomPage.Url = el1.GetAttribute("url");
                                newCustomPage.Title = el1.GetAttribute("title");
                                // GetAttribute returns an empty string for a missing attribute, so
                                // this check also drops entries that lack one.
                                if (!string.IsNullOrEmpty(newCustomPage.Name) && !string.IsNullOrEmpty(newCustomPage.Url) && !string.IsNullOrEmpty(newCustomPage.Title))
                                {
                                    customTabList.Add(newCustomPage);
                                }
                            }
                        }
                    }
                }

                logger.LogBreezeAPIExit(methodNameBase);
                return customTabList.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
            return null;
        }
        }


        /// <summary>
        /// Deletes each listed directory with all its contents, but only when its full path begins
        /// with the application root. Directories are processed in order; the first one outside the
        /// root throws and stops the loop, and those already deleted stay deleted. Every error,
        /// including a null array, returns IsSuccess false with the exception message, and the
        /// error is not written to the log.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public BreezeQueryResult DeleteFilesOnIIS([FromUri] string[] directorys)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
                MethodBase.GetCurrentMethod().ReflectedType != null
                    ? MethodBase.GetCurrentMethod().ReflectedType.FullName
                    : string.Empty, MethodBase.GetCurrentMethod().Name);

            BreezeQueryResult result = new BreezeQueryResult();

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                // GetFullPath normalizes the mapped root so it compares in the same form as
                // DirectoryInfo.FullName.
                string rootPath = Path.GetFullPath(System.Web.HttpContext.Current.Server.MapPath("~/"));
                foreach (string file in directorys)
                {
                    // A relative path resolves against the process's current directory, not the
                    // application root, and is then checked against the root.
                    var dirinfo = new DirectoryInfo(file);
                    // Comparison ignores case because Windows paths are case-insensitive; for
                    // example, a folder under the root in upper case still passes.
                    if (!dirinfo.FullName.StartsWith(rootPath, StringComparison.OrdinalIgnoreCase))
                    {
                        throw new UnauthorizedAccessException("Directory is outside the application folder.");
                    }
                    // Passing true deletes all subfolders and files; without it, a non-empty
                    // directory would throw.
                    dirinfo.Delete(true);
                }

            result.IsSuccess = true;
                result.Message = "Delete files successfully!";

                logger.LogBreezeAPIExit(methodNameBase);
                return result;
        }
            catch (Exception ex)
        {
            result.IsSuccess = false;
            result.Message = ex.Message;
                logger.LogBreezeAPIExit(methodNameBase);
                return result;
        }
        }

        /// <summary>
        /// Returns false only when both the user name and the e-mail are null or empty; either one
        /// alone is enough for true.
        /// </summary>
        [HttpGet]
        public bool SendPasswordEmailOut(string userName, string email)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                if (string.IsNullOrEmpty(userName) && string.IsNullOrEmpty(email))
                {
                    logger.LogInfo("[LOG INFO RETURN] Null user name or e-mail address.");
                    logger.LogBreezeAPIExit(methodNameBase);
                    return false;
                }

                logger.LogBreezeAPIExit(methodNameBase);
                return true;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                throw;
            }
        }

        /// <summary>
        /// Creates a five-character verification code and its picture, returning the picture as a
        /// PNG data URI at index 0 and the code text at index 1. The data URI can be used directly
        /// as an image source on the client. Errors are logged and rethrown.
        /// </summary>
        [HttpGet]
        public string[] GetValidateCode()
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                Spa.Helper.ValidateCode CreateValidateCode = new Spa.Helper.ValidateCode();
                string vCode = CreateValidateCode.CreateValidateCode(5);
                byte[] arrImage = CreateValidateCode.CreateValidateGraphic(vCode);
                // The prefix labels the bytes as PNG and base64 makes them fit in a JSON string.
                string vImage = "data:image/png;base64," + Convert.ToBase64String(arrImage, 0, arrImage.Length);
                string[] vCodes = new string[] { vImage, vCode };

                logger.LogBreezeAPIExit(methodNameBase);
                return vCodes;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                throw;
            }
        }

        /// <summary>
        /// Lists the factories from the data service; null is returned both when the service has
        /// none and when it throws.
        /// </summary>
        [HttpGet]
        public IQueryable<RENVATECFactory> GetFactories()
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                IList<RENVATECFactory> factories = _renvatecDataService.GetFactories();

                logger.LogBreezeAPIExit(methodNameBase);
                // AsQueryable wraps the in-memory list so the return type matches Breeze query
                // endpoints; null passes through unchanged.
                return factories == null ? null : factories.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                return null;
            }
        }

        /// <summary>
        /// Sets the current factory in the data service and returns true, or false after logging
        /// any error.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public bool SetCurrentFactory(string factoryName)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                _renvatecDataService.SetCurrentFactory(factoryName);

                logger.LogBreezeAPIExit(methodNameBase);
        return true;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                return false;
            }
        }

        /// <summary>
        /// Sub-factories of the given factory; a null service result and a failure both come back
        /// as null.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECSubFactory> GetSubFactories(string factoryUid)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                IList<RENVATECSubFactory> subFactories = _renvatecDataService.GetSubFactories(factoryUid);

                logger.LogBreezeAPIExit(methodNameBase);
                return subFactories == null ? null : subFactories.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                return null;
            }
        }

        /// <summary>
        /// Passes both identifiers and the isGetFromDB flag straight to the data service; a null
        /// result or an error gives null.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECSubFactory> GetSubFactoriesTree(string factoryUid, string subFactoryUid, bool isGetFromDB)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                var subFactories = _renvatecDataService.GetSubFactoriesTree(factoryUid, subFactoryUid, isGetFromDB);

                logger.LogBreezeAPIExit(methodNameBase);
                return subFactories == null ? null : subFactories.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                return null;
            }
        }

        /// <summary>
        /// Sub-factory tree for the given machine, with the same null-on-empty and null-on-error
        /// rule as the other tree queries.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECSubFactory> GetSubFactoryTreeByMachine(string machineUid)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                var subFactories = _renvatecDataService.GetSubFactoryTreeByMachine(machineUid);

                logger.LogBreezeAPIExit(methodNameBase);
                return subFactories == null ? null : subFactories.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                return null;
            }
        }

        /// <summary>
        /// Machines in the given factory's tree; null both when none are returned and on error.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECMachine> GetMachinesInFactoryTree(string factoryUid)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                var Machines = _renvatecDataService.GetMachinesInFactoryTree(factoryUid);

                logger.LogBreezeAPIExit(methodNameBase);
                return Machines == null ? null : Machines.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                return null;
            }
        }

        /// <summary>
        /// Parses both JSON strings into lists before the service call, so malformed JSON throws
        /// before the service is reached and the method returns false. Only true or false reaches
        /// the caller; error details go to the log.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public bool SetProgramsMachinesRel(string programsJson, string machinesJson)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                List<RENVATECProgram> programs = Spa.Helper.JsonHelper.ToObject<List<RENVATECProgram>>(programsJson);
                List<RENVATECMachine> machines = Spa.Helper.JsonHelper.ToObject<List<RENVATECMachine>>(machinesJson);
                _renvatecDataService.SetProgramsMachinesRel(programs, machines);

                logger.LogBreezeAPIExit(methodNameBase);
                return true;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                return false;
            }
        }

        /// <summary>
        /// Adds or changes one program-machine relation through the data service; isAddRelationship
        /// defaults to true when the query omits it. Unlike the list variant, the error message is
        /// returned in the result.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public BreezeQueryResult SetProgramMachineRel(string programUID, string machineUID, bool isAddRelationship = true)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            BreezeQueryResult result = new BreezeQueryResult();

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);

                _renvatecDataService.SetProgramMachineRel(programUID, machineUID, isAddRelationship);
                result.IsSuccess = true;

                logger.LogBreezeAPIExit(methodNameBase);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                result.IsSuccess = false;
                result.Message = ex.Message;

                logger.LogBreezeAPIExit(methodNameBase);
                return result;
            }
        }

        /// <summary>
        /// Returns whatever object the data service gives for the program scheduler; errors are
        /// logged and rethrown.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public dynamic GetProgramScheduler()
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);
                var task = _renvatecDataService.GetProgramScheduler();
                logger.LogBreezeAPIExit(methodNameBase);
                return task;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                throw;
            }
        }

        /// <summary>
        /// Returns the calibration task for the machine from the data service; errors are logged
        /// and rethrown, not turned into null.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public RENVATECMachineCalibrationTask GetMachineCalibrationTask(string machineUid)
        {
            string methodNameBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType != null ? MethodBase.GetCurrentMethod().ReflectedType.FullName : string.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogBreezeAPIEnter(methodNameBase);
                var task = _renvatecDataService.GetMachineCalibrationTask(machineUid);
                logger.LogBreezeAPIExit(methodNameBase);
                return task;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(methodNameBase);
                throw;
            }
        }
        #endregion
    }
}
