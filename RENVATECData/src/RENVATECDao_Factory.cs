/*
 * Builds and looks up factory, sub-factory and machine models from SPF objects, and manages
 * vaults, configuration scope and role assignments tied to a factory. Lookups read the user's
 * RENVATECUserFactory relationships, interface queries or structured trees. Tree walks recurse
 * through Children and collect into a list or dictionary passed by ref, so every level of the
 * recursion shares one instance. The tree walks bind machines to the _currentRENVATECFactory
 * field, while GetMachinesByFactory takes the owning factory as an argument. Factory switching
 * rewrites the query and create configurations, the access-level cache and the role collection in
 * _spfSessionData, so SwitchToFactory must run before SetDefaultFactoryWithRoles reads
 * RoleCollection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using RENVATEC.Library;
using RENVATEC.Library.Extension;
using RENVATECStrings.Properties;
using SPF.Client.Administration;
using SPF.Client.Configuration;
using SPF.Client.Schema.Model;
using SPF.Client.SchemaHelper;
using SPF.Client.ServiceProvider;
using SPF.Client.Card;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        #region Factory Helper
        /// <summary>
        /// get all the factories user can perform
        /// </summary>
        /// <param name="userObject">the user SPFObject</param>
        /// <returns>list of RENVATECFactory founded</returns>
        private IList<RENVATECFactory> GetUserAccessibleFactories(IObject userObject)
        {
            // The log label is built from the declaring type's full name and this method's name.
            // ReflectedType can be null, in which case the type part of the label is an empty
            // string.
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            // LogExit is written on every return path and again in the catch before the bare
            // throw. The bare throw rethrows with the original stack trace, so enter and exit log
            // lines stay paired even when an exception escapes.
            try
            {
                logger.LogEnter(formater);
                var factories = new List<RENVATECFactory>();
                // Only objects reached through the RENVATECUserFactory relationship are considered. A
                // user with no such relationships gets an empty list, never null.
                var objFactories = GetEnd2Objects(userObject, "RENVATECUserFactory");
                if (objFactories == null)
                {
                    logger.LogExit(formater);
                    return factories;
                }
                // The relationship collection is walked through its enumerator's Value. Only
                // SPFPlant objects are wrapped; null entries and objects of other classes are
                // skipped without a log line.
                var enumerator = objFactories.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    var objFactory = enumerator.Value;
                    if (objFactory != null && objFactory.ClassDefinitionUID == "SPFPlant")
                    {
                        var factory = new RENVATECFactory(objFactory);
                        factories.Add(factory);
                    }
                }
                logger.LogExit(formater);
                return factories;
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// get all the factories in current host
        /// </summary>
        /// <returns>list of RENVATECFactory founded</returns>
        private IList<RENVATECFactory> GetAllFactories()
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                var results = new List<RENVATECFactory>();
                // A blank RENVATECFactory serves only as the query template. Every object returned
                // is wrapped, with no class check and no machines loaded, unlike
                // CreateRENVATECFactory.
                var objFactories = FindRENVATECObjectsByInterface(new RENVATECFactory());
                foreach (var objFactory in objFactories)
                {
                    var factory = new RENVATECFactory(objFactory);
                    results.Add(factory);
                }
                logger.LogExit(formater);
                return results;
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// create RENVATECFactory according to IObject, and set its machines
        /// </summary>
        /// <param name="obj">IObject of a RENVATECFactory</param>
        /// <returns>RENVATECFactory</returns>
        private RENVATECFactory CreateRENVATECFactory(IObject obj)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                var factory = new RENVATECFactory(obj);
                // Machines are filled from the factory's RENVATECFactoryMachines relationships. If obj
                // is null, GetMachinesByFactory returns null and RENVATECMachines is left null.
                factory.RENVATECMachines = GetMachinesByFactory(obj, factory);
                logger.LogExit(formater);
                return factory;
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// get RENVATECFactory by name provide
        /// </summary>
        /// <param name="factoryName">RENVATECFactory name</param>
        /// <returns>RENVATECFactory, 'null' if nothing founded</returns>
        private RENVATECFactory GetFactoryByName(string factoryName)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // The name lookup uses a blank RENVATECFactory as template. The result is accepted
                // only when its class is SPFPlant, so any other class yields null just like a
                // miss. No machines are loaded on the returned factory.
                var objFactory = GetObjectByModelName(factoryName, new RENVATECFactory());
                if (objFactory != null && objFactory.ClassDefinitionUID == "SPFPlant")
                {
                    logger.LogExit(formater);
                    return new RENVATECFactory(objFactory);
                }
                logger.LogExit(formater);
                return null;
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// set all the machines in provided factory
        /// </summary>
        /// <param name="factory">an instance of factory</param>
        private void SetFactoryMachines(RENVATECFactory factory, string subFactoryUid)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // Only a null factory is guarded. The machines come from subFactoryUid, not from
                // the factory's own identity, so the caller chooses which subtree fills this
                // factory.
                if (factory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory.");
                    logger.LogExit(formater);
                    return;
                }
                // Machines gathered this way are bound to _currentRENVATECFactory, not to the
                // factory argument.
                var machines = GetAllMachinesInFactoryTree(subFactoryUid);
                // The existing list is emptied before the reference is replaced, so any other
                // holder of that list instance sees it empty. The new list is sorted by Name with
                // the default string comparer.
                factory.RENVATECMachines.Clear();
                factory.RENVATECMachines =
                     machines.OrderBy(p => p.Name).ToList();
                logger.LogExit(formater);
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// get RENVATECSubFactory tree in recursively
        /// </summary>
        /// <param name="factoryStructuredObject">container of the factory</param>
        /// <param name="subFactories">subfactories in the tree</param>
        private void GetSubFactoriesTree(StructuredObject factoryStructuredObject,
            ref Dictionary<string, RENVATECSubFactory> subFactories)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // A null node, or a node with no Children, ends this branch. Because this check
                // runs before the dictionary is created, a call on such a node can leave a null
                // dictionary null.
                if (factoryStructuredObject?.Children == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Factory has no subfactories.");
                    logger.LogExit(formater);
                    return;
                }
                // Passing the dictionary by ref lets the first level create it, and all recursive
                // calls then add to that same instance.
                if (subFactories == null)
                {
                    subFactories = new Dictionary<string, RENVATECSubFactory>();
                }
                // The key prefix is the UID of the node walked at this level, so each sub-factory
                // is keyed by its direct parent's UID followed by its own UID. With parent F1 and
                // child S2, the key is F1S2.
                var factoryUid = factoryStructuredObject.IObject.UID;
                foreach (StructuredObject objSubFactory in factoryStructuredObject.Children)
                {
                    // Children of any other class are skipped together with all their descendants,
                    // so a sub-factory below a node of another class is never reached.
                    if (objSubFactory.IObject.ClassDefinitionUID != "RENVATECSubFactory")
                    {
                        continue;
                    }
                    var subFactory = new RENVATECSubFactory(objSubFactory.IObject);
                    // A key already present is not overwritten, but the recursion still descends
                    // into that child, so the child's own sub-factories are still collected.
                    if (!subFactories.Keys.Contains(factoryUid + subFactory.UID))
                    {
                        subFactories.Add(factoryUid + subFactory.UID, subFactory);
                    }
                    GetSubFactoriesTree(objSubFactory, ref subFactories);
                }
                logger.LogExit(formater);
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// get RENVATECMachine tree in recursively
        /// </summary>
        /// <param name="factoryStructuredObject">container of the factory</param>
        /// <param name="machines">machines in the tree</param>
        private void GetMachinesInFactoryTree(StructuredObject factoryStructuredObject, ref IList<RENVATECMachine> machines)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // A null node, or a node with no Children, ends this branch. The list is created
                // only after this check, so a null list passed in can stay null.
                if (factoryStructuredObject?.Children == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Factory has no subfactories.");
                    logger.LogExit(formater);
                    return;
                }
                if (machines == null)
                {
                    machines = new List<RENVATECMachine>();
                }
                // Machine children are collected but not descended into. Every other child, of any
                // class, is walked recursively, so machines nested under intermediate nodes are
                // found.
                foreach (StructuredObject objMachine in factoryStructuredObject.Children)
                {
                    if (objMachine.IObject.ClassDefinitionUID == "RENVATECMachine")
                    {
                        // Machines are tied to _currentRENVATECFactory, whatever factory the tree
                        // belongs to.
                        var machine = CreateRENVATECMachine(objMachine.IObject, _currentRENVATECFactory);
                        // De-duplication relies on RENVATECMachine's equality, so a machine reached by
                        // two paths is added once only if that equality matches them.
                        if (!machines.Contains(machine))
                        {
                            machines.Add(machine);
                        }
                    }
                    else
                    {
                        GetMachinesInFactoryTree(objMachine, ref machines);
                    }
                }
                logger.LogExit(formater);
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// Get a list machines based on factory uid - recursion
        /// </summary>
        /// <param name="factoryUid"></param>
        /// <returns>a list of machines</returns>
        private IList<RENVATECMachine> GetAllMachinesInFactoryTree(string factoryUid)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                var machines = new List<RENVATECMachine>();
                // Each structured object returned for factoryUid becomes a machine with no class
                // check and no further descent. The same equality-based duplicate check as in the
                // tree walk applies.
                foreach (StructuredObject objMachine in GetAllMachinesInFactory(factoryUid).GetStructure())
                {
                    var machine = CreateRENVATECMachine(objMachine.IObject, _currentRENVATECFactory);
                    if (!machines.Contains(machine))
                    {
                        machines.Add(machine);
                    }
                }
                logger.LogExit(formater);
                return machines;
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// get all the RENVATECMachine objects in RENVATECFactory
        /// </summary>
        /// <param name="objFactory">structure object</param>
        /// <param name="renvatecFactory">an instance of factory</param>
        /// <returns>All the RENVATECMachine under the factory</returns>
        private IList<RENVATECMachine> GetMachinesByFactory(IObject objFactory, RENVATECFactory renvatecFactory)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // Null inputs return null, while a factory without machines returns an empty list,
                // so callers see two different empty results.
                if (objFactory == null || renvatecFactory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory.");
                    logger.LogExit(formater);
                    return null;
                }
                IList<RENVATECMachine> machines = new List<RENVATECMachine>();
                IRelDictionary relations = null;
                // Any exception while reading the relationships is swallowed and treated like
                // having none, so the method returns an empty list instead of failing.
                try
                {
                    relations = objFactory.GetEnd1Relationships().GetRels("RENVATECFactoryMachines");
                }
                catch (Exception) { }
                if (relations == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] No machines found for factory.");
                    logger.LogExit(formater);
                    return machines;
                }
                var enumerator = relations.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    // Entries that do not expose the IRel interface are skipped. For the rest, the
                    // candidate machine is the relationship's end 2 object.
                    var relation = enumerator.Value.Interfaces["IRel"] as IRel;
                    if (relation == null)
                    {
                        continue;
                    }
                    var machineObject = relation.GetEnd2();
                    // Related objects that are not RENVATECMachine are ignored. Unlike the tree walk,
                    // there is no duplicate check here.
                    if (machineObject.ClassDefinitionUID != "RENVATECMachine")
                    {
                        continue;
                    }
                    // Machines built here are tied to the renvatecFactory argument, not to
                    // _currentRENVATECFactory as in the tree walks.
                    var machine = CreateRENVATECMachine(machineObject, renvatecFactory);
                    machines.Add(machine);
                }
                logger.LogExit(formater);
                return machines;
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// whether the factory is valid, must have a name
        /// </summary>
        /// <param name="factory">an instance of factory</param>
        /// <returns>if a Factory is valid</returns>
        private bool ValidateFactory(RENVATECFactory factory)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                if (factory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory.");
                    logger.LogExit(formater);
                    return false;
                }
                // Names are compared case-insensitively by upper-casing both sides, so "Plant A"
                // clashes with an existing "PLANT a". An object with the same UID as factory is
                // excluded, so a factory can be saved again under its own name.
                var obj = FindRENVATECObjectsByInterface(new RENVATECFactory()).FirstOrDefault(
                      p => p.Name.ToUpper() == factory.Name.ToUpper() && p.UID != factory.UID);
                // A name clash throws instead of returning false. As a result, the method returns
                // false only for a null factory and true otherwise.
                if (obj != null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Factory already exists.");
                    // The language is set from _cultureName before the resource text is read for
                    // the exception message.
                    RENVATECApplication.Current.SetCurrentLanguage(_cultureName);
                    throw new SmartQualityException(Resources.Dao_FactoryNameExist);
                }
                logger.LogExit(formater);
                return true;
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// get Factories with Report data
        /// </summary>
        /// <param name="dateFilter">the filter about date</param>
        /// <returns>List of RENVATECFactory</returns>
        private List<RENVATECFactory> GetFactoriesWithReportData(string dateFilter)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // A null or empty filter returns null, not an empty list.
                if (string.IsNullOrEmpty(dateFilter))
                {
                    logger.LogInfo("[LOG INFO RETURN] Null or empty date filter.");
                    logger.LogExit(formater);
                    return null;
                }
                DateTime startDate;
                DateTime endDate;
                // The filter is passed by ref because CalculateDateByFilter rewrites it into a
                // granularity, "Day" or "Month", and that rewritten value is what reaches the next
                // call. The boolean result is not checked.
                CalculateDateByFilter(ref dateFilter, out startDate, out endDate);
                // Exit is logged before the delegated call, so work done there falls outside this
                // method's enter/exit pair. If that call throws, the catch logs exit a second
                // time.
                logger.LogExit(formater);
                return GetFactoriesWithReportDataAndMachineStatus(startDate, endDate, dateFilter);
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// calculate the data by filter
        /// </summary>
        /// <param name="dateFilter">the filter about date</param>
        /// <param name="startDate">out param, the startDate of the filter</param>
        /// <param name="endDate">out param, the endDate of the filter</param>
        /// <returns></returns>
        private Boolean CalculateDateByFilter(ref string dateFilter, out DateTime startDate, out DateTime endDate)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                DateTime dateOfToday;
                var dateNow = DateTime.Now;
                // Formatting to a date-only string and parsing it back yields today at midnight.
                dateOfToday = DateTime.Parse(dateNow.ToString("yyyy-MM-dd"));
                // These defaults hold when the filter is empty or unrecognised: start is the
                // current moment and end is the next midnight. Every recognised filter also ends
                // its range at the start of tomorrow.
                startDate = DateTime.Now;
                endDate = dateOfToday.AddDays(1.0);
                if (string.IsNullOrEmpty(dateFilter))
                {
                    logger.LogInfo("[LOG INFO RETURN] Null or empty date filter.");
                    logger.LogExit(formater);
                    return false;
                }
                // Days are numbered from the enum's numeric value, Monday 1 to Saturday 6, with
                // Sunday mapped from 0 to 7, so weeks start on Monday.
                var dayOfWeek = dateOfToday.DayOfWeek == DayOfWeek.Sunday
                    ? 7
                    : Convert.ToInt32(dateOfToday.DayOfWeek.ToString("d"));
                // Unlisted filter values leave dateFilter unchanged and the defaults in place, and
                // the method still returns true.
                switch (dateFilter)
                {
                    case "thisMonth":
                        dateFilter = "Day";
                        // Adding 1 minus the day of month moves back to the 1st. On the 15th, that
                        // is AddDays(-14).
                        startDate = dateOfToday.AddDays(1.0 - dateOfToday.Day);
                        break;
                    case "thisYear":
                        dateFilter = "Month";
                        // Moving back month-minus-1 months lands in January with the same day
                        // number, which January's 31 days can always hold. AddDays(1 - day) then
                        // reaches January 1st; on the 20th of May that is AddMonths(-4) followed
                        // by AddDays(-19).
                        dateNow = dateOfToday.AddMonths(1 - dateOfToday.Month);
                        startDate = dateNow.AddDays(1.0 - dateOfToday.Day);
                        break;
                    case "today":
                        dateFilter = "Day";
                        startDate = dateOfToday;
                        break;
                    case "this2Week":
                        dateFilter = "Day";
                        // This goes back to the Monday of the previous week. On a Wednesday,
                        // dayOfWeek is 3 and 1 - 3 - 7 = -9 days.
                        startDate =
                            dateOfToday.AddDays(
                                1.0 -
                                dayOfWeek - 7);
                        break;
                    case "thisWeek":
                        dateFilter = "Day";
                        // On a Wednesday, 1 - 3 = -2 days gives this week's Monday; on a Sunday, 1
                        // - 7 = -6.
                        startDate =
                            dateOfToday.AddDays(1.0 -
                                                dayOfWeek);
                        break;
                }
                logger.LogExit(formater);
                return true;
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// Get a list of currency string from database, according to factory.
        /// </summary>
        /// <returns>a list of currency string</returns>
        private List<string> GetFactoryProductionCurrencyList()
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                var currencyList = new List<string>();
                // An empty entry is always present, including when the currency list is null.
                // After sorting with the default comparer, it comes first.
                currencyList.Add("");
                var listCurrency = _spfObjects.RENVATECWorldCurrencyList;
                if (listCurrency == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null currency list.");
                    logger.LogExit(formater);
                    return currencyList;
                }
                var enumerator = listCurrency.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    var obj = enumerator.Value;
                    if (obj != null)
                    {
                        // Only names of non-null entries are added, and duplicate names are kept.
                        currencyList.Add(obj.Name);
                    }
                }
                logger.LogExit(formater);
                return currencyList.OrderBy(p => p).ToList();
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }
        #endregion

        #region Common Helper
        /// <summary>
        /// create a vault for the factory and relate it to the factory
        /// </summary>
        /// <param name="objContainer">container object</param>
        /// <param name="objFactory">factory object</param>
        private void ConfigFactoryVault(ContainerObjectDictionary objContainer, IObject objFactory)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // The vault is named after the factory, and its folder is that name combined under
                // _strVaultPath.
                var strVaultName = objFactory.Name;
                var strVaultFolderPath = Path.Combine(_strVaultPath, strVaultName);
                // If a vault with this name already exists, it is reused unchanged, and the
                // relationship below is still created against it.
                var objVaultLocation = CreateVault(objContainer, strVaultName, "", strVaultFolderPath,
                    _spfObjects.RENVATECHost);
                // The relationship is only added to the caller's container; committing is left to
                // the caller.
                objContainer.CreateRel("SPFConfigurationItemVault", objFactory, objVaultLocation);
                logger.LogExit(formater);
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// create a vault among factory or host
        /// </summary>
        /// <param name="objContainer">container object</param>
        /// <param name="strVaultName">vault name</param>
        /// <param name="strVaultDescription">vault description</param>
        /// <param name="strVaultFolderPath">vault folder path</param>
        /// <param name="objHost">host object</param>
        /// <returns>vault object</returns>
        private IObject CreateVault(ContainerObjectDictionary objContainer, string strVaultName,
            string strVaultDescription,
            string strVaultFolderPath, IObject objHost)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // An existing vault with the same name is returned as found, so the description,
                // folder path and host passed in are not applied to it.
                var ip = GetVaultByName(strVaultName);
                if (ip != null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null vault.");
                    logger.LogExit(formater);
                    return ip;
                }
                ip = objContainer.CreateObject("SPFVault", strVaultName, strVaultDescription);
                // The three ISPFVault properties are all set as strings, including the file count.
                ip.Interfaces["ISPFVault"].Properties["SPFSubDirectoryProperty"].SetValue("Obj.Class");
                ip.Interfaces["ISPFVault"].Properties["SPFSubDirMaxFileCount"].SetValue("500");
                ip.Interfaces["ISPFVault"].Properties["SPFLocalPath"].SetValue(strVaultFolderPath);
                // The new vault and its host relationship exist only in objContainer until the
                // caller commits it.
                objContainer.CreateRel("SPFVaultHost", ip, objHost);
                logger.LogExit(formater);
                return ip;
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// get the vault by name
        /// </summary>
        /// <param name="strVaultName">vault name</param>
        /// <returns>the vault object</returns>
        private IObject GetVaultByName(string strVaultName)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                var list = FindRENVATECObjectsByInterface("ISPFVault", strVaultName);
                logger.LogExit(formater);
                // When several vaults share a name, only the first match is returned.
                return list.Count > 0 ? list.FirstOrDefault() : null;
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }
        #endregion

        /// <summary>
        /// Set the current create scope to configuration top
        /// </summary>
        private void SetCreateScopeToConfigureTop()
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                if (_spfSessionData == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null SPF session.");
                    logger.LogExit(formater);
                    return;
                }
                var conItem = _spfSessionData.ConfigurationTop.Interfaces["ISPFConfigurationItem"]
                    as ISPFConfigurationItem;
                if (conItem == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null config items.");
                    logger.LogExit(formater);
                    return;
                }
                // Passing true asks for the create node, as in SwitchToFactory, where true feeds
                // ConfigurationCreate. Only the create scope moves to the configuration top;
                // ConfigurationQuery is left as it is.
                var confNode = conItem.GetConfigurationNode(true);
                _spfSessionData.ConfigurationCreate = new SPFConfiguration(ref _spfSessionData, ref confNode);
                logger.LogExit(formater);
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// Switch to specified factory
        /// </summary>
        /// <param name="objFactory">Factory</param>
        private void SwitchToFactory(IObject objFactory)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                if (objFactory == null || _spfSessionData == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory or no SPF session.");
                    logger.LogExit(formater);
                    return;
                }
                // The switch is skipped only when both the query and the create plant levels
                // already carry this factory's UID. A match in just one of them still rebuilds
                // both.
                if (_spfSessionData.ConfigurationQuery.Levels.Plant != null
                    && _spfSessionData.ConfigurationQuery.Levels.Plant.ConfigItem.UID == objFactory.UID
                    && _spfSessionData.ConfigurationCreate.Levels.Plant != null
                    && _spfSessionData.ConfigurationCreate.Levels.Plant.ConfigItem.UID == objFactory.UID)
                {
                    logger.LogInfo("[LOG INFO RETURN] No need to switch factory.");
                    logger.LogExit(formater);
                    return;
                }
                // A factory object without the ISPFConfigurationItem interface returns before
                // roles are saved or the session is touched.
                var conItem = objFactory.Interfaces["ISPFConfigurationItem"] as ISPFConfigurationItem;
                if (conItem == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null config item.");
                    logger.LogExit(formater);
                    return;
                }
                // SaveRoles runs while the previous configuration and role collection are still in
                // place.
                _spfObjects.SaveRoles();
                // false yields the query node and true the create node, and each feeds its own new
                // SPFConfiguration.
                var confNodeQuery = conItem.GetConfigurationNode(false);
                var confNodeCreate = conItem.GetConfigurationNode(true);
                _spfSessionData.ConfigurationQuery = new SPFConfiguration(ref _spfSessionData, ref confNodeQuery);
                _spfSessionData.ConfigurationCreate = new SPFConfiguration(ref _spfSessionData, ref confNodeCreate);
                // Cached interface access levels are cleared so entries from the previous factory
                // are not kept. The role collection is then reloaded for the session user in the
                // new factory.
                _spfSessionData.InterfaceAccessLevels.Clear();
                _spfSessionData.RoleCollection = _spfObjects.GetRolesForUserInFactory(
                    _spfSessionData.User.IObject.UID, objFactory.UID);
                logger.LogExit(formater);
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// Switch to default factory according to factory name
        /// </summary>
        private void SwitchToDefaultFactory(string factoryName, bool setAsDefaultFactory)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // Unlike SwitchToFactory, a missing session here is an error: it throws after
                // setting the language for the message.
                if (_spfSessionData == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null SPF session.");
                    RENVATECApplication.Current.SetCurrentLanguage(_cultureName);
                    throw new SmartQualityException(Resources.Dao_NoLoginData);
                }
                // The switch is skipped when both plant levels already carry factoryName, compared
                // case-insensitively under the current culture. In that case no default is saved,
                // even when setAsDefaultFactory is true.
                if (_spfSessionData.ConfigurationQuery.Levels.Plant != null
                    && _spfSessionData.ConfigurationCreate.Levels.Plant != null
                    && string.Equals(_spfSessionData.ConfigurationQuery.Levels.Plant.Name, factoryName,
                        StringComparison.CurrentCultureIgnoreCase)
                    && string.Equals(_spfSessionData.ConfigurationCreate.Levels.Plant.Name, factoryName,
                        StringComparison.CurrentCultureIgnoreCase))
                {
                    logger.LogInfo("[LOG INFO RETURN] No need to switch default factory.");
                    logger.LogExit(formater);
                    return;
                }
                var objFactory = GetObjectByModelName(factoryName, new RENVATECFactory());
                // An unknown name returns without switching or saving a default.
                if (objFactory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory.");
                    logger.LogExit(formater);
                    return;
                }
                // SwitchToFactory must run first because it reloads RoleCollection for the new
                // factory, and that collection is what gets saved as the default roles. If it
                // returned early, the roles already in the session are sent instead.
                SwitchToFactory(objFactory);
                if (setAsDefaultFactory)
                {
                    SetDefaultFactoryWithRoles(objFactory, _spfSessionData.RoleCollection);
                }
                logger.LogExit(formater);
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// Set Roles as default for current user in Factory using ServerRequest
        /// </summary>
        private void SetDefaultFactoryWithRoles(IObject pobjFactory, IObjectDictionary pobjRoles)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // The request carries the factory's object node twice, under QueryConfigs and
                // under CreateConfig, followed by the roles node. Query scope, create scope and
                // roles therefore travel in one request.
                var request = new ServerRequest(_spfSessionData, "LoadConfigRoleSelectionData");
                var queryConfigIObjectElement = request.Request.CreateElement("QueryConfigs");
                // ImportNode copies the factory's node, with its children, into the request
                // document. A node owned by another document cannot be appended without this step.
                queryConfigIObjectElement.AppendChild(request.Request.ImportNode(pobjFactory.GetObjectNode(), true));
                request.AddQueryElement(queryConfigIObjectElement);
                var createConfigIObjectElement = request.Request.CreateElement("CreateConfig");
                createConfigIObjectElement.AppendChild(request.Request.ImportNode(pobjFactory.GetObjectNode(), true));
                request.AddQueryElement(createConfigIObjectElement);
                request.AddQueryElement(pobjRoles.GetObjectsNode("Roles"));
                ServerRequestExecute(request);
                logger.LogExit(formater);
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }
        /// <summary>
        /// Assign a user with roles in a factory
        /// </summary>
        /// <param name="objUser">User</param>
        /// <param name="objRoles">Roles</param>
        /// <param name="objFactory">Factory</param>
        private void AssignUserWithRolesInPlant(IObject objUser, IObjectDictionary objRoles, IObject objFactory)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // An empty role dictionary returns before a container or any assignment is
                // created.
                if (objUser == null || objRoles.Count == 0 || objFactory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null user, roles, or factory.");
                    logger.LogExit(formater);
                    return;
                }
                // A fresh container is created from the session, so this overload commits on its
                // own, unlike the five-argument overload.
                var objContainer = new ContainerObjectDictionary(ref _spfSessionData);
                var enumerator = objRoles.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    var obj = enumerator.Value;
                    // Each assignment is named roleUID.userUID.factoryUID; for role R1, user U7
                    // and factory F3, the name is R1.U7.F3. Each one is linked to the factory, the
                    // role and the user.
                    var objAssignment = objContainer.CreateObject("SPFRoleAssignment",
                        obj.UID + "." + objUser.UID +
                        "." + objFactory.UID, "");
                    objContainer.CreateRel(
                       "SPFRoleAssignmentConfigItem", objAssignment, objFactory);
                    objContainer.CreateRel(
                        "SPFRoleAssignmentRole", objAssignment, obj);
                    objContainer.CreateRel(
                        "SPFRoleAssignmentUser", objAssignment, objUser);
                }
                // All assignments are committed together, once, after the loop.
                objContainer.Commit();
                // When the user is the session user, the roles are merged into the cached roles
                // for this factory without duplicates, so the current session sees them without
                // reloading.
                if (objUser.UID == _spfSessionData.User.IObject.UID)
                {
                    _spfObjects.GetRoles(objFactory).AddRangeUniquely(objRoles);
                }
                logger.LogExit(formater);
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }

        /// <summary>
        /// Assigns a user with roles in plant.
        /// </summary>
        /// <param name="objContainer">The obj container.</param>
        /// <param name="objUser">The obj user.</param>
        /// <param name="objRoles">The obj roles.</param>
        /// <param name="objFactory">The obj factory.</param>
        /// <param name="bIncludeSubPlant">if set to <c>true</c> [b include sub plant].</param>
        private void AssignUserWithRolesInPlant(ContainerObjectDictionary objContainer, IObject objUser,
            IObjectDictionary objRoles, IObject objFactory, bool bIncludeSubPlant)
        {
            var currentMethod = MethodBase.GetCurrentMethod().ReflectedType;
            var formater = string.Format(Resources.RENVATECLoggerAPIBaseFormat,
                currentMethod != null ? currentMethod.FullName : string.Empty,
                MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(formater);
                // This overload works inside the caller's container and commits nothing, so the
                // caller must commit.
                if (objContainer == null || objUser == null || objRoles.Count == 0 || objFactory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null container, user, roles, or factory.");
                    logger.LogExit(formater);
                    return;
                }
                var enumerator = objRoles.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    var obj = enumerator.Value;
                    var objAssignment = objContainer.CreateObject("SPFRoleAssignment",
                        obj.UID + "." + objUser.UID +
                        "." + objFactory.UID, "");
                    if (bIncludeSubPlant)
                    {
                        // With bIncludeSubPlant, the assignment's SPFIncludeSubConfigurations flag
                        // is set to true; otherwise it is left unset.
                        objAssignment.Interfaces["ISPFRoleAssignment"]
                            .Properties["SPFIncludeSubConfigurations"].SetValue(true);
                    }
                    objContainer.CreateRel(
                        "SPFRoleAssignmentConfigItem", objAssignment, objFactory);
                    objContainer.CreateRel(
                        "SPFRoleAssignmentRole", objAssignment, obj);
                    objContainer.CreateRel(
                        "SPFRoleAssignmentUser", objAssignment, objUser);
                    // Each role is also made a default role of the user, which the three-argument
                    // overload does not do.
                    objContainer.CreateRel(
                        "SPFLoginUserDefaultRole", objUser, obj);
                }
                // After the loop, the factory becomes the user's default query and create
                // configuration, with one relationship each whatever the number of roles.
                objContainer.CreateRel(
                    "SPFLoginUserDefaultQueryConfig", objUser, objFactory);
                objContainer.CreateRel(
                    "SPFLoginUserDefaultCreateConfig", objUser, objFactory);
                logger.LogExit(formater);
            }
            catch (Exception)
            {
                logger.LogExit(formater);
                throw;
            }
        }
    }
}
