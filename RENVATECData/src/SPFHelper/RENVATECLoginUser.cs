/*
 * Works out which factories the logged-in user of an SPF session may see. HasFactoryRestriction
 * reads a boolean flag from the user's IMMSUser interface. On first access, AccessibleFactories
 * uses that flag to choose between the factories linked to the user and every factory. It keeps
 * the chosen dictionary in a field, and the same instance returns that dictionary from then on.
 */
using System;

using RENVATEC.Domain.SPFIntegration.SPFHelper;

using SPF.Client.Schema;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;

namespace RENVATEC.Data.SPFHelper
{
    public class RENVATECLoginUser
    {
        #region Global Variables
        SPF.Client.Administration.SPFSession _spfSession = null;
        /// <summary>
        /// Stays null until AccessibleFactories first runs, then holds the dictionary it chose.
        /// </summary>
        IObjectDictionary _accessibleFactories = null;
        #endregion

        public RENVATECLoginUser(SPF.Client.Administration.SPFSession spfSession)
        {
            _spfSession = spfSession;
        }
        
        #region Factory Visibility
        public bool HasFactoryRestriction
        {
            get
            {
                // Each test guards the next one, so ToBoolean runs only on a property that exists.
                // A user without the IMMSUser interface, or with the property unset, counts as
                // unrestricted.
                return _spfSession.User.IObject.Interfaces.Contains("IMMSUser") &&
                    _spfSession.User.IObject.Interfaces["IMMSUser"].Properties["RENVATECUserFactoryRestriction"] != null &&
                    _spfSession.User.IObject.Interfaces["IMMSUser"].Properties["RENVATECUserFactoryRestriction"].ToBoolean();
            }
        }

        public IObjectDictionary AccessibleFactories
        {
            get
            {
                if (_accessibleFactories == null)
                {
                    // Restricted users see only the factories linked to them by RENVATECUserFactory;
                    // all other users see every IMMSFactory. The restriction is read once, so
                    // later changes are not reflected.
                    if (HasFactoryRestriction)
                    {
                        _accessibleFactories = _spfSession.User.IObject.GetEnd1Relationships().GetRels("RENVATECUserFactory").GetEnd2s();
                    }
                    else
                    {
                        _accessibleFactories = _spfSession.GetObjectsByName("*", "IMMSFactory");
                    }
                }
                return _accessibleFactories;
            }
        }
        #endregion 
    }
}
