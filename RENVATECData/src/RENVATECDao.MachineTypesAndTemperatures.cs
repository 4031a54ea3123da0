/*
 * Reads and writes machine data through the session helpers that this data access class shares
 * with its other partial files. Category sub-type names come from _spfObjects, which is set only
 * after a successful Login. A machine is in use when it has a current RENVATECLinkedIn
 * relationship. Temperature readings are created as new objects linked to their machine and
 * committed in one container, or read back for a date range in creation order. The save path hands
 * failures to ThrowException, while the logged lookups log their exit and rethrow.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Xml.Serialization;
using RENVATEC.Client.Utils;
using RENVATEC.Factory.Data;
using RENVATECStrings.Properties;
using SPF.Client;
using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Definition;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using RENVATEC.Factory.Data.IO.Menu;
using RENVATEC.Factory.Data.IO.SystemConfiguration;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        /// <summary>
        /// Returns the distinct sub-type names under a category, sorted, with an empty string
        /// always present as a blank first choice. Sub-types named B, A and B give the list "", A,
        /// B. When the helper returns no dictionary, the list holds only the empty string. Null
        /// entries are skipped, and a name already in the list, including one that is empty, is not
        /// added again.
        /// </summary>
        private List<string> GetMachineCategoryTypesByUID(string categoryUID)
        {
            // The logger name combines the declaring type's full name, or an empty string when
            // reflection gives none, with the method name, and every LogEnter and LogExit call
            // below uses it.
            string strLoggerName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                                                 MethodBase.GetCurrentMethod().ReflectedType != null
                                                     ? MethodBase.GetCurrentMethod().ReflectedType.FullName
                                                     : String.Empty,
                                                 MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(strLoggerName);
                List<string> result = new List<string> { string.Empty };
                var objSubCategories = _spfObjects.GetMachineCategorySubTypes(categoryUID);
                if (objSubCategories == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null obj dictionary.");
                    logger.LogExit(strLoggerName);
                    return result;
                }

                var enumerator = objSubCategories.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    var objSubCategory = enumerator.Value;
                    if (objSubCategory == null)
                    {
                        continue;
                    }

                    if (!result.Contains(objSubCategory.Name))
                    {
                        result.Add(objSubCategory.Name);
                    }
                }
                logger.LogExit(strLoggerName);
                return result.OrderBy(p => p).ToList();
            }
            catch (Exception)
            {
                // The exit is logged on the failing path as well, and the bare throw rethrows the
                // original exception with its stack trace intact.
                logger.LogExit(strLoggerName);
                throw;
            }
        }

        /// <summary>
        /// A machine counts as in use only when it resolves to a server object and has a current
        /// RENVATECLinkedIn object at End1 of RENVATECLinkedInMachine. A null or empty UID, or an unknown
        /// machine, answers false and makes no server call.
        /// </summary>
        private bool IsMachineInUse(string machineUid)
        {
            string strLoggerName = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                                                 MethodBase.GetCurrentMethod().ReflectedType != null
                                                     ? MethodBase.GetCurrentMethod().ReflectedType.FullName
                                                     : String.Empty,
                                                 MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(strLoggerName);

                if (string.IsNullOrEmpty(machineUid))
                {
                    logger.LogInfo("[LOG INFO RETURN] Null machine UID.");
                    logger.LogExit(strLoggerName);
                    return false;
                }

                // A model is built from the UID alone, only so that the server object can be
                // looked up.
                var machine = GetObjectByModelUID(new RENVATECMachine(machineUid), false);
                if (machine == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null obj machine.");
                    logger.LogExit(strLoggerName);
                    return false;
                }

                if (GetEnd1Object(machine, "RENVATECLinkedInMachine", "RENVATECLinkedIn", ExpandRelationSource.Today) == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null obj linked in.");
                    logger.LogExit(strLoggerName);
                    return false;
                }

                logger.LogExit(strLoggerName);
                return true;
            }
            catch (Exception)
            {
                logger.LogExit(strLoggerName);
                throw;
            }
        }

        /// <summary>
        /// Creates a new temperature object in a fresh container and copies the model's values onto
        /// it. It then links the object to the model's machine through
        /// RENVATECMachineMachineTemperature and commits everything once. UpdateAfterSave gives the
        /// model the committed server state. When no object can be created, the method returns and
        /// nothing is committed.
        /// </summary>
        public void Save(RENVATECMachineTemperature renvatecModel)
        {
            try
            {
                var container = new ContainerObjectDictionary(ref _spfSessionData);
                var obj = CreateNewObject(container, renvatecModel);
                if (obj == null)
                {
                    return;
                }

                renvatecModel.CopyTo(obj);

                // The machine is the first end of the relationship and the new temperature object
                // is the second.
                CreateRelationship(container, "RENVATECMachineMachineTemperature", GetObjectByRENVATECModel(renvatecModel.RENVATECMachine), obj);

                var objModel = CommitChanges(container, GetClassName(renvatecModel));
                if (objModel != null)
                {
                    renvatecModel.UpdateAfterSave(objModel);
                }
            }
            catch (Exception exp)
            {
                // Any failure, including one raised by the commit, goes to ThrowException instead
                // of being rethrown here.
                ThrowException(exp);
            }
        }

        /// <summary>
        /// Keeps only objects of class RENVATECMachineTemperature from the range query and returns them
        /// sorted by creation date. A null query result gives an empty list, never null.
        /// </summary>
        public IList<RENVATECMachineTemperature> GetMachineTemperatures(string machineUID, DateTime startDate, DateTime endDate)
        {
            var result = new List<RENVATECMachineTemperature>();
            var temperatureObjectList = RENVATECGetMachineTemperatureData(machineUID, startDate, endDate);
            if (temperatureObjectList == null)
            {
                return result;
            }

            var enumerator = temperatureObjectList.GetEnumerator();
            while (enumerator.MoveNext())
            {
                var objTemperature = enumerator.Value;
                if (objTemperature == null || objTemperature.ClassDefinitionUID != "RENVATECMachineTemperature")
                {
                    continue;
                }

                var temperature = new RENVATECMachineTemperature(objTemperature);
                result.Add(temperature);
            }

            return result.OrderBy(p => p.CreationDate).ToList();
        }
    }
}
