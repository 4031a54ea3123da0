/*
 * Helpers for the user and security role pages of the data access class, working against the SPF
 * session and the _userRepository list of user models. User lookups check that list first, create
 * it on first use, and add a model only when no cached entry has the same UID, so repeated lookups
 * for one UID return the same instance. Factory access for a user is written by
 * SetUserFactoryRels, which opens one container, passes it to DeleteUserAllFactoryRels or
 * UpdateUserFactoryRels depending on the user's restriction flag, and then commits once. Each
 * helper method logs entry, and logs exit on every return path and before rethrowing.
 */
using RENVATEC.Base;
using SPF.Client.Schema.Interface;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using SPF.Client.Schema.Collection;
using SPF.Client;
using SPF.Client.Schema.Model;
using SPF.Spec.Frwk;
using SPF.Client.Administration;
using RENVATEC.Provider;
using RENVATEC.Models;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        #region Fields

        #region Web Resource
        /// <summary>
        /// Base url for the renvatec view.
        /// </summary>
        private static string _renvatecViewUrl = string.Empty;
        #endregion

        #endregion

        #region Private Methods

        #region Helper Functions For the User Page

        /// <summary>
        /// Gets all the accessible users for the factory.
        /// </summary>
        /// <param name="factoryObject">The factory object IObject interface of SPF client.</param>
        /// <returns>The list of RENVATEC Users of type ObjectDictionary.</returns>
        private IObjectDictionary GetAccessibleUsersForFactory(IObject factoryObject)
        {
            // The logger tag is formatted from a resource pattern with the declaring type's full
            // name and the method name; when ReflectedType is null, an empty type name is used so
            // building the tag cannot throw. The same pattern opens every helper method below.
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                // Starts from the objects linked to this factory by the RENVATECUserFactory
                // relationship; this same dictionary is extended below and returned, so the caller
                // receives linked users and unrestricted users in one collection.
                IObjectDictionary userList = this.GetEnd1Objects(factoryObject, "RENVATECUserFactory");

                // A null relationship result ends the method here, so in that case the
                // unrestricted users are not collected either and the caller gets null rather than
                // an empty dictionary.
                if (userList == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] No accessible users for factory found.");
                    logger.LogExit(loggerAPI);
                    return null;
                }


                // Add users in the restrict factory selection.
                IObjectEnumerator objectEnumerator = _spfSessionData.GetObjectsByName("*", "IMMSUser").GetEnumerator();

                // Every IMMSUser in the session is checked: a user with no
                // RENVATECUserFactoryRestriction property, or whose display value upper-cases to
                // FALSE (so "false" and "False" both match), is added. Such users are therefore
                // listed for every factory, whatever their relationships.
                while (objectEnumerator.MoveNext())
                {
                    if (objectEnumerator.Value.Interfaces["IMMSUser"].Properties["RENVATECUserFactoryRestriction"] == null)
                    {
                        userList.Add(objectEnumerator.Value);
                    }
                    else
                    {
                        if (objectEnumerator.Value.Interfaces["IMMSUser"].Properties["RENVATECUserFactoryRestriction"].DisplayValue.ToUpper() == "FALSE")
                        {
                            userList.Add(objectEnumerator.Value);
                        }
                    }
                }


                logger.LogExit(loggerAPI);
                return userList;
            }
            catch (Exception exp)
            {
                // Exit is logged before the exception is rethrown unchanged with its original
                // stack, keeping enter and exit entries paired in the log; every helper here
                // follows this pattern.
                logger.LogExit(loggerAPI);
                throw;
            }
        }


        /// <summary>
        /// Sets all users to repository.
        /// </summary>
        private void SetAllUsers()
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                // Each IMMSUser object goes through the IObject overload of AddUserToRepository,
                // so users already in the cache keep their existing model instance and are not
                // wrapped again.
                foreach (IObject objUser in FindRENVATECObjectsByInterface("IMMSUser"))
                {
                    AddUserToRepository(objUser);
                }

                logger.LogExit(loggerAPI);
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }

        /// <summary>
        /// Adds user to repository.
        /// </summary>
        /// <param name="user">The user model to add.</param>
        private void AddUserToRepository(RENVATECUser user)
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                // The cache is created lazily, so each method that writes to it has to check for
                // null first.
                if (_userRepository == null)
                {
                    _userRepository = new List<RENVATECUser>();
                }

                // Duplicate guard by UID: when a model with the same UID is already cached, the
                // passed instance is not added and the cached one stays authoritative.
                if (_userRepository.FirstOrDefault(p => p.UID == user.UID) == null)
                {
                    _userRepository.Add(user);
                }

                logger.LogExit(loggerAPI);
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }

        /// <summary>
        /// Adds user to repository.
        /// </summary>
        /// <param name="objUser">The IObject interface of user.</param>
        /// <returns>The new added user object.</returns>
        private RENVATECUser AddUserToRepository(IObject objUser)
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                if (_userRepository == null)
                {
                    _userRepository = new List<RENVATECUser>();
                }

                // Returns the cached model for this UID when present; otherwise it wraps objUser
                // in a new model, caches it and returns it. In both cases the caller gets the
                // instance held in the cache.
                RENVATECUser user = _userRepository.FirstOrDefault(p => p.UID == objUser.UID);
                if (user == null)
                {
                    user = new RENVATECUser(objUser);
                    _userRepository.Add(user);
                }

                logger.LogExit(loggerAPI);
                return user;
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }

        /// <summary>
        /// Gets user by UID.
        /// </summary>
        /// <param name="UID">The UID to get.</param>
        /// <returns>The user by UID.</returns>
        private RENVATECUser GetUserByUID(string UID)
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                // Get from the existing user list.
                RENVATECUser user = null;
                // A null cache is treated as a miss and not created here; if the store lookup
                // below succeeds, the model overload of AddUserToRepository creates it.
                if (_userRepository != null)
                {
                    user = _userRepository.FirstOrDefault(p => p.UID == UID);
                }

                // A cache hit returns without any store query, so changes made in the store after
                // the model was cached are not reflected here.
                if (user != null)
                {
                    logger.LogExit(loggerAPI);
                    return user;
                }


                // Get from database and set data to user repository.
                IObject objUser = this.GetObjectByModelUID(new RENVATECUser(UID));

                // The store lookup uses a model built from the UID alone; when nothing is found,
                // user stays null and null is returned to the caller.
                if (objUser != null)
                {
                    user = new RENVATECUser(objUser);
                    this.AddUserToRepository(user);
                }

                logger.LogExit(loggerAPI);
                return user;
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }

        /// <summary>
        /// Gets user by object.
        /// </summary>
        /// <param name="objModel">The object to get from.</param>
        /// <returns>The user from the object.</returns>
        private RENVATECUser GetUserByObject(IObject objModel)
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                // Objects whose class definition UID differs from the one GetClassName gives for a
                // RENVATECUser are rejected with null, so objects that are not users are not added
                // to the cache by this method.
                if (objModel == null || objModel.ClassDefinitionUID != GetClassName(new RENVATECUser()))
                {
                    logger.LogInfo("[LOG INFO RETURN] Obj model is null or class definition UID is invalid.");
                    logger.LogExit(loggerAPI);
                    return null;
                }

                // Get from the existing user list.
                RENVATECUser user = null;
                if (_userRepository != null)
                {
                    // Same UID lookup as the other helpers; a cached instance is returned as is,
                    // without being refreshed from objModel.
                    user = _userRepository.Where(p => p.UID == objModel.UID).FirstOrDefault();
                }

                if (user != null)
                {
                    logger.LogExit(loggerAPI);
                    return user;
                }


                // Add to repository if not found before.
                if (_userRepository == null)
                {
                    _userRepository = new List<RENVATECUser>();
                }

                // On a miss, the model is built from objModel itself rather than fetched from the
                // store again, and it is cached before being returned.
                user = new RENVATECUser(objModel);
                _userRepository.Add(user);

                logger.LogExit(loggerAPI);

                return user;
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }

        /// <summary>
        /// Create the default user roles.
        /// </summary>
        /// <param name="user">The user to create roles for.</param>
        /// <returns>The dictionary containing the roles.</returns>
        private IObjectDictionary CreateDefaulUserRoles(RENVATECUser user)
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                // The container is bound to the current session; the three roles are looked up by
                // name as ISPFRole objects and added in the order RENVATECAuthoringRole,
                // RENVATECViewerRole, Viewer.
                ObjectDictionary roleData = new ObjectDictionary(ref _spfSessionData);
                roleData.Add(_spfSessionData.GetObjectByName("RENVATECAuthoringRole", "ISPFRole"));
                roleData.Add(_spfSessionData.GetObjectByName("RENVATECViewerRole", "ISPFRole"));
                roleData.Add(_spfSessionData.GetObjectByName("Viewer", "ISPFRole"));

                logger.LogExit(loggerAPI);

                return roleData;
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }

        /// <summary>
        /// Validates user.
        /// </summary>
        /// <param name="user">The user to validate.</param>
        /// <returns>True if user is valid, false otherwise.</returns>
        private bool ValidateUser(RENVATECUser user)
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                // A null user is reported as invalid with false instead of an exception; name
                // clashes, by contrast, are reported by throwing.
                if (user == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null user.");
                    logger.LogExit(loggerAPI);
                    return false;
                }

                // Looks for a stored user object with the same login name. A match with a
                // different UID means another user already holds that name; a match with the same
                // UID is the user itself, for example when an existing user is edited, and passes.
                IObject existedObj = this.GetObjectByModelName(user.SPFLoginName, user);

                // Prevent same name in different objects.
                if (existedObj != null && existedObj.UID != user.UID)
                {
                    // The language is set from _cultureName before the message resource is read,
                    // so the exception text follows that culture; the catch below logs exit and
                    // rethrows it.
                    RENVATECApplication.Current.SetCurrentLanguage(_cultureName);

                    throw new SmartQualityException(RENVATECStrings.Properties.Resources.Dao_UserNameExist);
                }

                logger.LogExit(loggerAPI);
                return true;
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }

        /// <summary>
        /// Sets user factory relations.
        /// </summary>
        /// <param name="user">The user to add relations.</param>
        /// <param name="newFactories">The factories to add.</param>
        private void SetUserFactoryRels(RENVATECUser user, List<RENVATECFactory> newFactories)
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                // Without a stored user object there is nothing to relate, so the method returns
                // before any container is created or committed.
                IObject userObj = this.GetObjectByRENVATECModel(user);
                if (userObj == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to retrieve object by RENVATEC model.");
                    logger.LogExit(loggerAPI);
                    return;
                }

                // One container collects all relationship deletions and creations so that they are
                // committed together by the single Commit call after the branch.
                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref _spfSessionData);
                // An unrestricted user has all factory relationships removed, since
                // GetAccessibleUsersForFactory lists such users for every factory anyway; a
                // restricted user gets only the difference between the current and the requested
                // factories applied.
                if (!user.RENVATECUserFactoryRestriction)
                {
                    DeleteUserAllFactoryRels(user, userObj, spfContainer);
                }
                else
                {
                    UpdateUserFactoryRels(user, userObj, newFactories, spfContainer);

                }
                spfContainer.Commit();

                logger.LogExit(loggerAPI);
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }

        /// <summary>
        /// Updates user factory relations.
        /// </summary>
        /// <param name="user">The user to update.</param>
        /// <param name="userObj">The user IObject of SPF client.</param>
        /// <param name="newFactories">The factories to be added.</param>
        /// <param name="spfContainer">The container to store data.</param>
        private void UpdateUserFactoryRels(RENVATECUser user, IObject userObj, List<RENVATECFactory> newFactories, ContainerObjectDictionary spfContainer)
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                // Diff by UID: factories in newFactories that are missing from the user's current
                // list are added, current ones missing from newFactories are removed, and those in
                // both are left alone. Example: current {A, B} and new {B, C} give added {C} and
                // removed {A}.
                IList<RENVATECFactory> existedFactories = user.RENVATECFactories;

                List<string> addedFactoryUIDs = new List<string>();
                foreach (RENVATECFactory factory in newFactories)
                {
                    if (existedFactories.FirstOrDefault(p => p.UID == factory.UID) == null)
                    {
                        addedFactoryUIDs.Add(factory.UID);
                    }
                }

                List<string> removedFactoryUIDs = new List<string>();
                foreach (RENVATECFactory factory in existedFactories)
                {
                    if (newFactories.FirstOrDefault(p => p.UID == factory.UID) == null)
                    {
                        removedFactoryUIDs.Add(factory.UID);
                    }
                }

                // Removals are queued before additions; for each UID, the factory object is
                // fetched through a model built from that UID, and the relationship is deleted
                // with the value Terminated.
                foreach (string factoryUID in removedFactoryUIDs)
                {
                    this.DeleteRelationship(spfContainer, "RENVATECUserFactory", userObj, this.GetObjectByModelUID(new RENVATECFactory(factoryUID)),
                        "Terminated");
                }

                // Each added UID gets a new RENVATECUserFactory relationship from the user object
                // to the factory object fetched by UID, queued in the same container.
                foreach (string factoryUID in addedFactoryUIDs)
                {
                    this.CreateRelationship(spfContainer, "RENVATECUserFactory", userObj, this.GetObjectByModelUID(new RENVATECFactory(factoryUID)));
                }

                logger.LogExit(loggerAPI);
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }

        /// <summary>
        /// Deletes all user factory relations.
        /// </summary>
        /// <param name="user">The user to delete from.</param>
        /// <param name="userObj">The IObject interface object of the user.</param>
        /// <param name="spfContainer">The container to store data.</param>
        private void DeleteUserAllFactoryRels(RENVATECUser user, IObject userObj, ContainerObjectDictionary spfContainer)
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                // Repeats the caller's check: for a restricted user, the relationships are kept
                // and nothing is queued in the container.
                if (user.RENVATECUserFactoryRestriction)
                {
                    logger.LogInfo("[LOG INFO RETURN] Could not delete due to RENVATEC user factory restriction.");
                    logger.LogExit(loggerAPI);
                    return;
                }

                // Delete all the factory relations of current user 
                foreach (RENVATECUserFactoryRel rel in user.RENVATECUserFactoryRels)
                {
                    // Relationships are found through the factory UIDs on the user's
                    // RENVATECUserFactoryRels models, so that list has to be filled, for example
                    // by SetUserData, for anything to be deleted; an empty list queues nothing.
                    this.DeleteRelationship(spfContainer, "RENVATECUserFactory", userObj, GetObjectByModelUID(new RENVATECFactory(rel.RENVATECFactoryUID)),
                    "Terminated");
                }

                logger.LogExit(loggerAPI);
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }

        /// <summary>
        /// Sets user data.
        /// </summary>
        /// <param name="user">The user to set data.</param>
        private void SetUserData(RENVATECUser user)
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                if (user == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] User is null.");
                    logger.LogExit(loggerAPI);
                    return;
                }

                // The lookup is by the model's UID; a user that is not yet stored returns here
                // with its relation list left as it was.
                IObject userObj = this.GetObjectByModelUID(user);
                if (userObj == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to retrieve user object.");
                    logger.LogExit(loggerAPI);
                    return;
                }

                // Set factory of the user.
                user.RENVATECUserFactoryRels.Clear();
                // The relation list has already been cleared and is rebuilt with one
                // RENVATECUserFactoryRel per factory accessible to the stored user object, so the
                // model mirrors the store. Example: two accessible factories give exactly two
                // relations, whatever the list held before.
                IList<RENVATECFactory> factoryList = GetUserAccessibleFactories(userObj);
                foreach (RENVATECFactory factory in factoryList)
                {
                    RENVATECUserFactoryRel userFactoryRel = new RENVATECUserFactoryRel(user, factory);
                    user.RENVATECUserFactoryRels.Add(userFactoryRel);
                }

                logger.LogExit(loggerAPI);
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }

        }

        /// <summary>
        /// Changes the password for a user.
        /// </summary>
        /// <param name="username">The user name to change on.</param>
        /// <param name="password">The password to change.</param>
        private void ChangePassword(string username, string password)
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(loggerAPI);

                // A null or empty user name returns before any hashing, and nothing is changed.
                if (string.IsNullOrEmpty(username))
                {
                    logger.LogInfo("[LOG INFO RETURN] User name is null or empty.");
                    logger.LogExit(loggerAPI);
                    return;
                }

                // The password is passed through the SPF security utilities' hash function; the
                // resulting hash, not the plain text, is what gets applied.
                string passwordCraeteByUsed = SPF.Utilities.SecurityUtilities.CreateHashFromPassword(password);
                // The hash is applied only when the name exactly matches the session user's login
                // name, using an ordinal, case-sensitive comparison, and only to that session
                // user; for any other name the method returns with nothing changed.
                if (string.Equals(_spfSessionData.User.SPFLoginName, username))
                {
                    _spfSessionData.User.ChangeUserPassword(passwordCraeteByUsed);
                }

                logger.LogExit(loggerAPI);
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }
        #endregion
        #region Helper Functions For the Security Role Page

        /// <summary>
        /// Gets roles with managed roles.
        /// </summary>
        /// <returns>Each role followed by its managed child roles; empty when no roles are defined.</returns>
        private IList<RENVATECRole> GetRolesWithManagedRoles()
        {
            Type type = MethodInfo.GetCurrentMethod().ReflectedType;
            string loggerAPI = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, (object)(type != (Type)null ? type.FullName : string.Empty), (object)MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(loggerAPI);

                // Get structured role objects.
                StructuredObjectCollection structuredRoles = RENVATECGetRoles();

                // A null or empty role set ends the method early with an empty list.
                if (structuredRoles == null || structuredRoles.Count == 0)
                {
                    // Both a null and an empty role collection give an empty list, so callers can
                    // iterate the result without a null check.
                    logger.LogInfo("[LOG INFO RETURN] No user roles defined.");
                    logger.LogExit(loggerAPI);
                    return new List<RENVATECRole>();
                }

                // Init.
                List<RENVATECRole> roleList = new List<RENVATECRole>();

                // The result is a flat list in which each top-level role is followed directly by
                // its children. Example: P1 with children C1 and C2, then P2 with none, gives P1,
                // C1, C2, P2. Only one level of children is read.
                foreach (StructuredObject structuredRole in structuredRoles)
                {
                    // Get the parent role.
                    RENVATECRole role = new RENVATECRole(structuredRole.IObject);
                    roleList.Add(role);

                    // Get the child roles.
                    foreach (StructuredObject item in structuredRole.Children)
                    {
                        RENVATECRole managedRole = new RENVATECRole(item.IObject);
                        roleList.Add(managedRole);
                    }
                }

                logger.LogExit(loggerAPI);
                return roleList;
            }
            catch (Exception exp)
            {
                logger.LogExit(loggerAPI);
                throw;
            }
        }
        #endregion

        #endregion

        #region Custom Class Interfaces and Get/Set

        /// <summary>
        /// Class for storing iobject and object relationship.
        /// </summary>
        /// <remarks>
        /// Used temporarily in the find step data function for procedures as the Method is calling SPF Query Manager. 
        /// The step dependent relationship could not be performed in the query itself. 
        /// If a more graceful way is provided in the future, this part could be removed.
        /// </remarks>
        class IObjectRel
        {
            /// <summary>
            /// Both fields are public and set directly by the code that creates the pair; the class
            /// has no constructor or checks of its own.
            /// </summary>
            public IObject IObject;
            public IRel IRel;
        }

        /// <summary>
        /// Pairs a name with its SPF object; the constructor sets both values, and the setters stay
        /// public.
        /// </summary>
        class TemplateStepData
        {
            public string Name { get; set; }
            public IObject spfObject { get; set; }

            public TemplateStepData(string Name, IObject spfObject)
            {
                this.Name = Name;
                this.spfObject = spfObject;
            }
        }
        #endregion
    }
}
