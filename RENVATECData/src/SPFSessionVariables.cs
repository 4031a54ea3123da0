/*
 * Caches lookups made through one SPF session: file types, roles, vault, host, active status,
 * machine categories and currencies are fetched on first access and kept in fields. Roles are also
 * kept per factory in a Hashtable keyed by factory UID. The constructor seeds that table through
 * SaveRoles with the session's plant-level roles, and GetRoles fills in any missing factory from
 * its role assignments. The two GetRENVATECObject methods try the session's master collection
 * before the session's own lookups. GetClientPremission turns an SPF method's arguments into a
 * PermissionType.
 */
using System;
using System.Collections;

using SPF.Client.Administration;
using SPF.Client.Schema;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using SPF.Client.Schema.Collection;

using RENVATECStrings.Properties;
using RENVATEC.Domain.Factory;
using RENVATEC.Domain.Report;
using RENVATEC.Domain.GenericModel;
using RENVATEC.Domain.Machine;
using RENVATEC.Domain.User;
using RENVATEC.Domain.SQCapability;
using RENVATEC.Domain.Calibration;

namespace RENVATEC.Data
{
    class SPFSessionVariables
    {
        //Instance variables
        private SPFSession mobjSPFSession = null;
        /// <summary>
        /// Holds the host name that RENVATECHost uses to find the ISPFHost object; it is set only
        /// in the constructor.
        /// </summary>
        private string mstrFileServerHost = string.Empty;
        private ISPFFileTypeDictionary mobjFileTypes = null;
        private IObjectDictionary mobjRENVATECRoles = null;
        private IObject mobjRENVATECVault = null;
        private IObject mobjRENVATECHost = null;
        private IObject mobjActiveStatus = null;
        /// <summary>
        /// Maps a factory UID to the dictionary of roles the session user holds in that factory.
        /// Both GetRoles and SaveRoles add a key only when it is absent, and nothing here removes
        /// or replaces an entry, so the first dictionary stored for a UID is the one every later
        /// call sees.
        /// </summary>
        private System.Collections.Hashtable mobjRolesByFactoryUID = null;
        private IObjectDictionary mobjMachineCategories = null;
        private IObjectDictionary mobjRENVATECWorldCurrencyList = null;

        private readonly RENVATECLogger logger;

        public static string FileServerHost = string.Empty;
        public static string FileServerSiteName = string.Empty;


        /// <summary>
        /// SaveRoles runs after the session field is set because it reads the session's plant level
        /// and RoleCollection. The plant's UID is therefore already in the role table when
        /// construction ends, provided the session has a plant level. A later GetRoles for the
        /// plant returns the RoleCollection without walking role assignments.
        /// </summary>
        public SPFSessionVariables(SPFSession objSPFSession, string pstrFileServerHost)
        {
            // Set the spf session
            mobjSPFSession = objSPFSession;
            mstrFileServerHost = pstrFileServerHost;

            logger = new RENVATECLogger();

            SaveRoles();
        }


        /// <summary>
        /// Filled once on first access. Every object returned by the wildcard name query is checked
        /// again for the ISPFFileType interface before it is added. The cast to ObjectDictionary is
        /// how Add is reached on the file type dictionary.
        /// </summary>
        public ISPFFileTypeDictionary FileTypes
        {
            get
            {
                if (mobjFileTypes == null)
                {
                    mobjFileTypes = new ISPFFileTypeDictionary(mobjSPFSession);
                    foreach (IObject objType in mobjSPFSession.GetObjectsByName("*", "ISPFFileType"))
                    {
                        if (objType.Interfaces.Contains("ISPFFileType"))
                        {
                            ((ObjectDictionary)mobjFileTypes).Add(objType);
                        }
                    }
                }
                return mobjFileTypes;
            }
        }

        /// <summary>
        /// Cached on first access. The stored dictionary is whatever the query for ISPFRole objects
        /// whose names start with RENVATEC returns.
        /// </summary>
        public IObjectDictionary RENVATECRoles
        {
            get
            {
                if (mobjRENVATECRoles == null)
                {
                    mobjRENVATECRoles = new ObjectDictionary(ref mobjSPFSession);
                    mobjRENVATECRoles = mobjSPFSession.GetObjectsByName("RENVATEC*", "ISPFRole");
                }
                return mobjRENVATECRoles;
            }
        }

        /// <summary>
        /// Retrieves the RENVATEC vault.
        /// </summary>
        public IObject RENVATECVault
        {
            get
            {
                // A null result is not remembered, so each access repeats the name query until the
                // vault is found.
                if (mobjRENVATECVault == null)
                {
                    mobjRENVATECVault = mobjSPFSession.GetObjectByName("RENVATECVault", "ISPFVault");
                }
                return mobjRENVATECVault;
            }
        }

        /// <summary>
        /// Retrieves the RENVATEC host.
        /// </summary>
        public IObject RENVATECHost
        {
            get
            {
                // A host that cannot be found raises SmartQualityException, with the configured
                // host name in the message. The field stays null after that failure, so the next
                // access queries again; a caller gets either a host object or an exception.
                if (mobjRENVATECHost == null)
                {
                    mobjRENVATECHost = mobjSPFSession.GetObjectByName(mstrFileServerHost, "ISPFHost");
                    if (mobjRENVATECHost == null)
                    {
                        throw new SmartQualityException(string.Format(Resources.Dao_CannotFindHostErrorMessage, mstrFileServerHost));
                    }
                }
                return mobjRENVATECHost;
            }
        }

        /// <summary>
        /// Retrieves the active configuration status.
        /// </summary>
        public IObject ActiveConfigurationStatus
        {
            get
            {
                if (mobjActiveStatus == null)
                {
                    // Looked up by the fixed UID CS_Active in the ADMIN domain. As with the vault,
                    // a null result is not cached.
                    mobjActiveStatus = mobjSPFSession.GetObjectByUIDAndDomain("CS_Active", "ADMIN");
                }
                return mobjActiveStatus;
            }
        }

        /// <summary>
        /// Retrieves the roles for the current session.
        /// </summary>
        /// <param name="pobjFactory">Factory level for which to retrieve the roles.</param>
        /// <returns>The roles.</returns>
        public IObjectDictionary GetRoles(IObject pobjFactory)
        {
            IObjectDictionary objRoles = null;

            if (mobjRolesByFactoryUID == null)
            {
                mobjRolesByFactoryUID = new Hashtable();
            }

            // A cached entry is returned as it is, whether GetRoles stored it or SaveRoles did.
            // For the plant seeded by the constructor, this is the session's RoleCollection.
            if (mobjRolesByFactoryUID.Contains(pobjFactory.UID))
            {
                objRoles = mobjRolesByFactoryUID[pobjFactory.UID] as IObjectDictionary;
            }
            else
            {
                objRoles = new ObjectDictionary(ref mobjSPFSession);

                // A factory without ISPFConfigurationItem gets an empty dictionary. That empty
                // dictionary is still cached below, so the factory is never checked again.
                if (pobjFactory.Interfaces.Contains("ISPFConfigurationItem"))
                {
                    //retrieve all the role assignments for the configuration item
                    foreach (IObject objRoleAssignment in (pobjFactory.Interfaces["ISPFConfigurationItem"] as ISPFConfigurationItem).GetAllRoleAssignments(ExpandRelationSource.OnScreen))
                    {
                        //if the user is the same as the user in the session, get the role assigned to the user for this role assignment
                        if (objRoleAssignment.GetEnd1Relationships().GetRels("SPFRoleAssignmentUser", ExpandRelationSource.OnScreen).GetEnd2s().Contains(mobjSPFSession.User.IObject))
                        {
                            // A matching assignment contributes the single role at the end of its
                            // SPFRoleAssignmentRole relationship. The Contains test below lists a
                            // role once even when the user holds it through several assignments:
                            // two assignments that point to the same role give one entry.
                            IObject objRole = objRoleAssignment.GetEnd1Relationships().GetRel("SPFRoleAssignmentRole", ExpandRelationSource.OnScreen).GetEnd2();
                            //check if the role has already been added
                            if (!objRoles.Contains(objRole))
                            {
                                //add role to the list of roles for the factory level
                                objRoles.Add(objRole);
                            }
                        }
                    }
                }

                // Hashtable.Add throws on a key that already exists, so the add is guarded by a
                // Contains test on the same UID.
                if (!mobjRolesByFactoryUID.Contains(pobjFactory.UID))
                {
                    //add the role to the list of roles for the factory
                    mobjRolesByFactoryUID.Add(pobjFactory.UID, objRoles);
                }
            }
            return objRoles;
        }

        /// <summary>
        /// Retrieves the roles for the specified user in the specified factory.
        /// </summary>
        /// <param name="strUserUID">UID for the user.</param>
        /// <param name="strConfigUID">UID of the factory level for which to retrieve the roles.</param>
        /// <returns>The roles.</returns>
        public IObjectDictionary GetRolesForUserInFactory(string strUserUID, string strConfigUID)
        {
            // Calls the server method RENVATECGetRolesForUserInFactory synchronously with the user
            // and configuration UIDs, then builds the roles from the reply's /Reply/Container
            // node. The request's failures are checked only after the container has been
            // instantiated. The result is not stored in the per-factory table, so every call goes
            // to the server.
            ServerRequest objRequest = new ServerRequest(mobjSPFSession, "RENVATECGetRolesForUserInFactory");
            objRequest.AddQueryElement("UserUID", strUserUID);
            objRequest.AddQueryElement("ConfigUID", strConfigUID);
            objRequest.Execute();

            IObjectDictionary objRoles = mobjSPFSession.InstantiateContainer(objRequest.Response.SelectSingleNode("/Reply/Container"));

            //check for failures
            if (objRequest.HasFailures())
            {
                throw objRequest.GetFailureException();
            }
            // Failures are checked first and raised through GetFailureException. After that, only
            // the first entry of GetFailureExceptions is thrown.
            if (objRequest.HasExceptions())
            {
                //Throw the  first exception
                throw objRequest.GetFailureExceptions()[0] as Exception;
            }

            return objRoles;
        }

        /// <summary>
        /// Returns at once when there is no session. Otherwise it sends the user UID and the
        /// factories' objects node to RENVATECGetRolesForUserInFactories with ExecuteAsync. This
        /// method neither waits for nor reads the response, and it stores nothing.
        /// </summary>
        public void GetRolesForUserInFactory(string strUserUID, IObjectDictionary objFactories)
        {
            if (mobjSPFSession == null)
            {
                return;
            }
            ServerRequest objRequest = new ServerRequest(mobjSPFSession, "RENVATECGetRolesForUserInFactories");
            objRequest.AddQueryElement("UserUID", strUserUID);
            objRequest.AddQueryElement(objFactories.GetObjectsNode());
            objRequest.ExecuteAsync();
        }

        /// <summary>
        /// Saves the roles for the current user at the Pulse level.
        /// </summary>
        public void SaveRoles()
        {
            SaveRoles(null, null);
        }

        /// <summary>
        /// Saves the roles for the current user at the specified factory level.
        /// </summary>
        /// <param name="pobjFactory">The factory for which to save the roles.</param>
        /// <param name="pobjRoles">The dictionary of roles for the user in that factory.</param>
        public void SaveRoles(IObject pobjFactory, IObjectDictionary pobjRoles)
        {
            // The parameters are copied into locals so that the plant fallback below can replace
            // both.
            IObject objFactory = pobjFactory;
            IObjectDictionary objRoles = pobjRoles;

            if (mobjRolesByFactoryUID == null)
            {
                mobjRolesByFactoryUID = new Hashtable();
            }

            //If the factory is null, use the pulse.
            if (objFactory == null && mobjSPFSession.ConfigurationQuery.Levels.Plant != null)
            {
                // With no factory given and a plant level present, the plant's configuration item
                // and the session's RoleCollection take the place of both arguments. Any roles
                // passed in are ignored in that case.
                objFactory = mobjSPFSession.ConfigurationQuery.Levels.Plant.ConfigItem.IObject;
                objRoles = mobjSPFSession.RoleCollection;
            }

            // Nothing is stored while either value is null, for example when SaveRoles() runs on a
            // session without a plant level. An existing entry for the UID is kept, not
            // overwritten.
            if (objFactory != null && objRoles != null)
            {
                if (!mobjRolesByFactoryUID.Contains(objFactory.UID))
                {
                    //save the role to the list of roles for the factory
                    mobjRolesByFactoryUID.Add(objFactory.UID, objRoles);
                }
            }
        }

        /// <summary>
        /// Get object by UID
        /// </summary>
        /// <returns></returns>
        public IObject GetRENVATECObjectByModelUID(RENVATECModel renvatecModel, bool isUpdate = false)
        {
            // A null model or a null UID returns null without any lookup.
            if (renvatecModel == null || renvatecModel.UID == null)
            {
                return null;
            }

            IObject objResult = null;

            try
            {
                //MasterCollection pre-load 기능 사용.
                if (!isUpdate)
                {
                    // When isUpdate is true the master collection is skipped, so the object always
                    // comes from a session lookup by UID and domain.
                    objResult = mobjSPFSession.MasterCollection.GetByUID(renvatecModel.UID);
                }
            }
            catch (Exception ex)
            {
                // An exception from the master collection is logged and treated as a miss, so the
                // domain lookup below still runs.
                logger.LogError("[LOG Error] MasterCollection.GetByUID " + ex.Message);
            }

            if (objResult == null)
            {

                try
                {
                    // The domain depends on the model type: factories use SPFREFERENCE, users and
                    // the two task types use ADMIN, and everything else uses RENVATECCore.
                    if (renvatecModel is RENVATECFactory)
                    {
                        // Factories are looked up in SPFREFERENCE, users and the two task types in
                        // ADMIN, and every other model type in RENVATECCore. For example, a
                        // RENVATECUser with UID U1 is looked up as U1 in ADMIN.
                        objResult = mobjSPFSession.GetObjectByUIDAndDomain(renvatecModel.UID, "SPFREFERENCE");
                    }
                    else if (renvatecModel is RENVATECUser || renvatecModel is RENVATECPartProgramSchedulerTask || renvatecModel is RENVATECMachineCalibrationTask)
                    {
                        objResult = mobjSPFSession.GetObjectByUIDAndDomain(renvatecModel.UID, "ADMIN");
                    }
                    else
                    {
                        objResult = mobjSPFSession.GetObjectByUIDAndDomain(renvatecModel.UID, "RENVATECCore");
                    }
                }
                catch (Exception)
                {
                }
            }

            // Exceptions from the domain lookup are swallowed, so a failed lookup and a missing
            // object both return null.
            return objResult;
        }

        /// <summary>
        /// Get object by Name
        /// </summary>
        /// <returns></returns>
        public IObject GetRENVATECObjectByModelName(RENVATECModel pobjRENVATECModel, string pstrName, string pstrInterface)
        {
            // A model with a null UID goes straight to the name lookup. A null model throws inside
            // the try; the error is logged there and the name lookup still runs. Only errors from
            // the master collection are absorbed; errors from GetObjectByName reach the caller.
            IObject objResult = null;

            try
            {
                //MasterCollection pre-load 기능 사용.
                if (pobjRENVATECModel.UID != null)
                {
                    objResult = mobjSPFSession.MasterCollection.GetByUID(pobjRENVATECModel.UID);
                }
            }
            catch (Exception ex)
            {
                logger.LogError("[LOG Error] MasterCollection.GetByUID " + ex.Message);
            }

            if (objResult == null)
            {
                objResult = mobjSPFSession.GetObjectByName(pstrName, pstrInterface);
            }

            return objResult;
        }

        /// <summary>
        /// Returns the object with the specified UID in the specified domain.
        /// </summary>
        /// <param name="strUID">The UID of the object.</param>
        /// <param name="strDomain">The domain of the object.</param>
        /// <returns>The object.</returns>
        private IObject GetObjectByUIDAndDomain(string strUID, string strDomain)
        {
            // Calls the server method GetObjByUIDAndDomain and instantiates every /Reply/Container
            // node. A single object is returned as it is, and several objects are resolved by
            // indexing the dictionary with the UID. A reply with no container, a null dictionary
            // or zero objects returns null.
            ServerRequest objRequest = new ServerRequest(mobjSPFSession, "GetObjByUIDAndDomain");
            objRequest.AddQueryElement("Criteria", strUID);
            objRequest.AddQueryElement("Domain", strDomain);
            objRequest.Execute();
            if (objRequest.Response.SelectSingleNode("/Reply/Container") != null)
            {
                IObjectDictionary objObjects = mobjSPFSession.InstantiateObjects(objRequest.Response.SelectNodes("/Reply/Container"));
                if (objObjects == null)
                {
                    return null;
                }
                if (objObjects.Count == 1)
                {
                    return objObjects[0];
                }
                else if (objObjects.Count > 1)
                {
                    return objObjects[strUID];
                }
            }

            return null;
        }


        /// <summary>
        /// Retrieves the machine categories.
        /// </summary>
        /// <returns>The machine categories.</returns>
        public IObjectDictionary MachineCategories
        {
            get
            {
                if (mobjMachineCategories == null)
                {
                    IObject objEnumListType = mobjSPFSession.GetObjectByName("RENVATECMachineCategory", "IEnumListType");
                    // The categories are the end-2 objects of the Contains relationships on the
                    // RENVATECMachineCategory enum list type. Expanding +Contains on them loads
                    // their sub types together with the cached categories, which is where
                    // GetMachineCategorySubTypes reads from.
                    mobjMachineCategories = objEnumListType.GetEnd1Relationships().GetRels("Contains").GetEnd2s();

                    //load the sub types
                    mobjMachineCategories.ExpandRelation("+Contains");
                }

                return mobjMachineCategories;
            }
        }

        /// <summary>
        /// Get machine sub categories.
        /// </summary>
        /// <param name="pstrCategoryUID">UID for the machine category.</param>
        /// <returns>The machine sub types.</returns>
        public IObjectDictionary GetMachineCategorySubTypes(string pstrCategoryUID)
        {
            // A null or empty UID, or a UID that matches no category, returns null. The first
            // category with an equal UID is the one used.
            if (!string.IsNullOrEmpty(pstrCategoryUID))
            {
                foreach (IObject objCategory in MachineCategories)
                {
                    if (objCategory.UID == pstrCategoryUID)
                    {
                        // The sub types are read from the category's Contains relationships using
                        // the AllItems expand source.
                        return objCategory.GetEnd1Relationships().GetRels("Contains", ExpandRelationSource.AllItems).GetEnd2s();
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Retrieves the RENVATEC world currency list.
        /// </summary>
        /// <returns>The currencies.</returns>
        public IObjectDictionary RENVATECWorldCurrencyList
        {
            get
            {
                if (mobjRENVATECWorldCurrencyList == null)
                {
                    // When the enum list type is missing, the field stays null and the property
                    // returns null. The lookup then repeats on the next access.
                    IObject objECurrency = mobjSPFSession.GetObjectByName("RENVATECWorldCurrencyList", "IEnumListType");
                    if (objECurrency != null)
                    {
                        mobjRENVATECWorldCurrencyList = objECurrency.GetEnd1Relationships().GetRels("Contains").GetEnd2s();
                    }
                }
                return mobjRENVATECWorldCurrencyList;
            }
        }

        /// <summary>
        /// Retrieves the client permission for the specified method.
        /// </summary>
        /// <returns>A permission value.</returns>
        public PermissionType GetClientPremission(IObject objMethod)
        {
            // FactoryCreate is the starting value. Any combination not matched below, such as an
            // unknown SPFArgument1 or an action that area does not list, returns FactoryCreate.
            PermissionType objPermission = PermissionType.FactoryCreate;
            ISPFMethod objSPFMethod = ((SPF.Client.Schema.Interface.ISPFMethod)objMethod.Interfaces["ISPFMethod"]);

            // SPFArgument1 selects the area and SPFArgument3 the action. For example, Machine with
            // Update gives MachineUpdate, and Pulse with View gives PulseView.
            switch (objSPFMethod.SPFArgument1)
            {
                #region Factory
                case "Factory":
                    switch (objSPFMethod.SPFArgument3)
                    {
                        case "Create":
                            objPermission = PermissionType.FactoryCreate;
                            break;
                        case "Update":
                            objPermission = PermissionType.FactoryUpdate;
                            break;
                        case "Delete":
                            objPermission = PermissionType.FactoryDelete;
                            break;
                        case "View":
                            objPermission = PermissionType.FactoryView;
                            break;
                    }
                    break;
                #endregion
                #region SubFactory
                // SubFactory maps only Create. Any other action keeps the starting value.
                case "SubFactory":
                    switch (objSPFMethod.SPFArgument3)
                    {
                        case "Create":
                            objPermission = PermissionType.SubFactoryCreate;
                            break;
                    }
                    break;

                #endregion
                #region Machine
                case "Machine":
                    switch (objSPFMethod.SPFArgument3)
                    {
                        case "Create":
                            objPermission = PermissionType.MachineCreate;
                            break;
                        case "Update":
                            objPermission = PermissionType.MachineUpdate;
                            break;
                        case "Delete":
                            objPermission = PermissionType.MachineDelete;
                            break;
                        case "View":
                            objPermission = PermissionType.MachineView;
                            break;
                    }
                    break;
                #endregion
                #region User
                case "User":
                    switch (objSPFMethod.SPFArgument3)
                    {
                        case "Create":
                            objPermission = PermissionType.UserCreate;
                            break;
                        case "Update":
                            objPermission = PermissionType.UserUpdate;
                            break;
                        case "Delete":
                            objPermission = PermissionType.UserDelete;
                            break;
                        case "View":
                            objPermission = PermissionType.UserView;
                            break;
                    }
                    break;
                #endregion
                #region Workflow
                case "Workflow":
                    switch (objSPFMethod.SPFArgument3)
                    {
                        case "Attach":
                            objPermission = PermissionType.WorkflowAttach;
                            break;
                        case "Delete":
                            objPermission = PermissionType.WorkflowDelete;
                            break;
                        case "Update":
                            objPermission = PermissionType.WorkflowUpdate;
                            break;
                        case "Claim":
                            objPermission = PermissionType.WorkflowClaim;
                            break;
                        case "Reassign":
                            objPermission = PermissionType.WorkflowReassign;
                            break;
                        case "Reject":
                            objPermission = PermissionType.WorkflowReject;
                            break;
                        case "SignOff":
                            objPermission = PermissionType.WorkflowSignOff;
                            break;
                        case "View":
                            objPermission = PermissionType.WorkflowView;
                            break;
                        case "Report":
                            // Workflow with Report is the only case that reads SPFArgument4.
                            // Overdue gives WorkflowReportOverdue and Status gives
                            // WorkflowReportStatus; any other value leaves FactoryCreate.
                            switch (objSPFMethod.SPFArgument4)
                            {
                                case "Overdue":
                                    objPermission = PermissionType.WorkflowReportOverdue;
                                    break;
                                case "Status":
                                    objPermission = PermissionType.WorkflowReportStatus;
                                    break;
                            }
                            break;
                    }
                    break;
                #endregion
                #region Reports
                // Report maps Create, Print and View. Other actions, such as Update or Delete,
                // fall through to the starting value.
                case "Report":
                    switch (objSPFMethod.SPFArgument3)
                    {
                        case "Create":
                            objPermission = PermissionType.ReportCreate;
                            break;
                        case "Print":
                            objPermission = PermissionType.ReportPrint;
                            break;
                        case "View":
                            objPermission = PermissionType.ReportView;
                            break;
                    }
                    break;
                #endregion
                #region Pulse
                case "Pulse":
                    switch (objSPFMethod.SPFArgument3)
                    {
                        case "Update":
                            objPermission = PermissionType.PulseUpdate;
                            break;
                        case "View":
                            objPermission = PermissionType.PulseView;
                            break;
                    }
                    break;
                #endregion
                #region Product
                case "Product":
                    switch (objSPFMethod.SPFArgument3)
                    {
                        case "View":
                            objPermission = PermissionType.ProductView;
                            break;
                    }
                    break;
                #endregion
                #region SQStat
                case "SQStat":
                    switch (objSPFMethod.SPFArgument3)
                    {
                        case "View":
                            objPermission = PermissionType.SQStatView;
                            break;
                    }
                    break;
                #endregion
                #region Settings
                case "Settings":
                    switch (objSPFMethod.SPFArgument3)
                    {
                        case "Update":
                            objPermission = PermissionType.SettingsUpdate;
                            break;
                    }
                    break;
                #endregion
                #region Activity Log
                // ActivityLog maps only View. Any other action returns FactoryCreate.
                case "ActivityLog":
                    switch (objSPFMethod.SPFArgument3)
                    {
                        case "View":
                            objPermission = PermissionType.ActivityLogView;
                            break;
                    }
                    break;
                    #endregion
            }
            return objPermission;
        }
    }
}
