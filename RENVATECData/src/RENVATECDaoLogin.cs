/*
 * Manages the server session for the data access class. InitConfiguration stores the file server
 * settings, Login opens or reuses the connection and creates the session and its helper objects,
 * Logout ends the session, and DownloadProgram resolves a program's file URLs. The other partial
 * files read the session fields set here for every query and container. InitConfiguration must run
 * before Login for its file server host to reach the SPFSessionVariables that Login creates. Login
 * failures become SmartQualityException messages in the requested language.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SPF.Client;
using SPF.Client.Administration;
using SPF.Client.Model;
using SPF.Client.Schema.Model;
using SPF.Client.Schema.Enumeration;
using RENVATEC.Client.Utils;
using RENVATEC.Factory.Data;
using RENVATECStrings.Properties;
using System.Runtime.Remoting.Messaging;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        /// <summary>
        /// Used as the UI language for error messages and replaced by the culture passed to each
        /// Login.
        /// </summary>
        private string _cultureName = "EN-US";
        private string _strFileServerHost = string.Empty;
        private string _strFileSiteName = string.Empty;
        private string _strVaultPath = string.Empty;
        private string _strSPFDebugLogDirectory = string.Empty;

        public RENVATECDao()
        {
            logger = new RENVATECLogger();
        }

        /// <summary>
        /// Creates the connection only on the first call and reuses it after that. A domain login
        /// is refused unless the selected server allows automatic login. On success the session and
        /// its helper object are stored, and the current user is returned.
        /// </summary>
        public RENVATECUser Login(string userName, string password, string serverHost, string siteName, string hostName, RENVATECClient renvatecClient, string culture, bool isDomainLogin = false)
        {            
            try
            {
                _cultureName = culture;

                if (_spfConnection == null)
                {
                    _spfConnection = CreateSPFConnection(serverHost, siteName, renvatecClient);
                }

                // A missing connection also ends here, so the login below always has a connection
                // to use.
                if (_spfConnection == null || (isDomainLogin && !_spfConnection.Servers.SelectedServer.AutoLogin))
                {
                    RENVATECApplication.Current.SetCurrentLanguage(_cultureName);
                    throw new SmartQualityException(Resources.Dao_DomainLoginErrorMessage);
                }

                if (_spfConnection != null)
                {
                    try
                    {
                        _spfSessionData = _spfConnection.Login(userName, password, "", "", "", "", true, hostName, "false");
                    }
                    catch (Exception exp)
                    {
                        string strException = GetInnerException(exp).Message;
                        RENVATECApplication.Current.SetCurrentLanguage(_cultureName);
                        // The server message is matched by substring, in this order. For example,
                        // "Account locked" maps to the locked message and anything unmatched maps
                        // to the general contact-admin text. Only license messages are passed
                        // through with their original wording.
                        if (strException.IndexOf("Invalid username or password", StringComparison.CurrentCultureIgnoreCase) >= 0)
                        {
                            throw new SmartQualityException(Resources.Client_InvalidUserOrPsd);
                        }
                        else if (strException.IndexOf("license", StringComparison.CurrentCultureIgnoreCase) >= 0)
                        {
                            throw new SmartQualityException(strException);
                        }
                        else if (strException.IndexOf("locked", StringComparison.CurrentCultureIgnoreCase) >= 0)
                        {
                            throw new SmartQualityException(Resources.Client_UserLocked);
                        }
                        else
                        {
                            throw new SmartQualityException(Resources.Dao_SPFLoginException + " " + Resources.Client_ContactAdmin);
                        }
                    }
                }

                if (_spfSessionData != null)
                {
                    // Other methods read _spfObjects, such as the machine category lookup, so they
                    // work only after this login has produced a session.
                    _spfObjects = new SPFSessionVariables(_spfSessionData, _strFileServerHost);
                }

                return GetCurrentUser();
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }

            return null;
        }

        /// <summary>
        /// Ends the login record and asks the server, without waiting, to disconnect this host. It
        /// then clears the session, so a second call returns at once.
        /// </summary>
        public void Logout()
        {
            if (_spfSessionData == null)
            {
                return;
            }

            try
            {
                EndLoginRecord();

                _spfSessionData.CalledFrom = "RENVATECWeb";
                _spfSessionData.SPFConnection.CalledFrom = "RENVATECWeb";

                var request = new ServerRequest(_spfSessionData, "DisconnectUser");
                request.AddQueryElement("HostName", _spfSessionData.SPFConnection.HostName);
                // The request is sent asynchronously and not awaited, so a failure on the server
                // side does not reach the catch below.
                request.ExecuteAsync();

                _spfSessionData = null;
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }
        }

        /// <summary>
        /// Also copies the file server host and site name into static SPFSessionVariables settings,
        /// which affects every session. A debug level that does not parse as an integer, such as
        /// "high", leaves the previous level unchanged.
        /// </summary>
        public void InitConfiguration(string strFileServerHost, string strFileSiteName, string strVaultPath, string strDebugLevel, string strDebugLogDir)
        {
            _strFileServerHost = strFileServerHost;
            _strFileSiteName = strFileSiteName;
            _strVaultPath = strVaultPath;
            _strSPFDebugLogDirectory = strDebugLogDir;

            SPFSessionVariables.FileServerHost = _strFileServerHost;
            SPFSessionVariables.FileServerSiteName = _strFileSiteName;

            int intDebugLevel = 0;
            if (int.TryParse(strDebugLevel, out intDebugLevel))
            {
                _intSPFDebugLevel = intDebugLevel;
            }
        }

        public SPFSession ReturnSessionInfo()
        {
            return _spfSessionData;
        }

        /// <summary>
        /// Returns null unless a current factory is set, has machines, and includes the given
        /// machine UID. The program is then looked up by UID, and its file URLs are returned when
        /// it exists.
        /// </summary>
        public List<string> DownloadProgram(string programUID, string machineUID)
        {
            try
            {
                var factory = _currentRENVATECFactory;

                if (factory == null || factory.RENVATECMachines.Count == 0)
                {
                    return null;
                }

                if (factory.RENVATECMachines.Where(p => p.UID == machineUID).FirstOrDefault() == null)
                {
                    return null;
                }

                var program = new RENVATECProgram();
                program.UID = programUID;
                var objProgram = GetObjectByModelUID(program, false);
                if (objProgram != null)
                {
                    return DownloadFileUrls(objProgram);
                }
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }

            return null;
        }

        /// <summary>
        /// Same lookup as the overload above but without the factory and machine check; an unknown
        /// program UID gives null.
        /// </summary>
        public List<string> DownloadProgram(string programUID)
        {
            try
            {
                var program = new RENVATECProgram();
                program.UID = programUID;
                var objProgram = GetObjectByModelUID(program, false);
                if (objProgram != null)
                {
                    return DownloadFileUrls(objProgram);
                }
            }
            catch (Exception exp)
            {
                ThrowException(exp);
            }

            return null;
        }
    }
}
