/*
 * Persists and reads batch programs, exception records, execute records and factories through an
 * SPF session. Each write builds a ContainerObjectDictionary over _spfSessionData, then creates or
 * looks up the stored IObject, copies the model's values onto it, adds relationships and commits
 * them together. Reads rebuild models from objects found by UID, by interface, by relationship or
 * from the factory XML document. Factory state is shared through _currentObjFactory and
 * _currentRENVATECFactory, which SetCurrentFactory and GetCurrentFactory fill;
 * Update(RENVATECFactory) and GetSubFactories depend on them being set first. The batch and record
 * methods pass exceptions to ThrowException, while the factory methods log entry and exit and
 * rethrow.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Reflection;
using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using SPF.Client.Schema.Administration;
using RENVATECStrings.Properties;
using RENVATEC.Configuration;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        /// <summary>
        /// Filled by ExecuteRecordRepository on its first read from GetExecuteRecords, then
        /// returned as is on every later read.
        /// </summary>
        private IList<RENVATECExecuteRecord> _executeRecordRepository;
        /// <summary>
        /// Filled on first read of FactoryProductionCurrencyList; it stays null, and is loaded
        /// again on the next read, if the loader returns null.
        /// </summary>
        private List<string> _factoryProductionCurrencyList;
        /// <summary>
        /// Stored object of the factory picked by SetCurrentFactory; GetSubFactories reads
        /// top-level sub-factory relationships from it when given an empty or matching UID.
        /// </summary>
        private IObject _currentObjFactory;
        /// <summary>
        /// Cached model of the working factory, set by SetCurrentFactory and GetCurrentFactory and
        /// read by GetCurrentFactoryUID, GetSubFactories and Update(RENVATECFactory), which also
        /// copies saved values back into it.
        /// </summary>
        private RENVATECFactory _currentRENVATECFactory;
        private IList<RENVATECInfoNotify> _renvatecInfoNotifyRepository;
        private Dictionary<string, List<string>> _machineCategoriesWithTypes;
        /// <summary>
        /// Session handed by ref to every ContainerObjectDictionary and to QueryRequest; it also
        /// supplies ConfigurationTop and the logged-in User, and SetCurrentFactory throws when it
        /// is null.
        /// </summary>
        private SPFSession _spfSessionData;
        /// <summary>
        /// Supplies ActiveConfigurationStatus, which each newly saved factory is linked to.
        /// </summary>
        private SPFSessionVariables _spfObjects;
        private RENVATECLoginKindRecord _loginRecord;
        /// <summary>
        /// Receives the enter, info and exit lines written by the factory methods.
        /// </summary>
        private readonly RENVATECLogger logger;
        private int _intSPFDebugLevel;
        private SPFConnection _spfConnection;
        public object IsSPFWindowsAuthenticatedMode;
        private IList<RENVATECOptions> _renvatecOptionsRepository;
        private IList<RENVATECProb> _renvatecProbRepository;
        private IList<RENVATECProgram> _programRepository;
        private IList<RENVATECUser> _userRepository;

        /// <summary>
        /// Save the specified batch program.
        /// </summary>
        /// <param name="batchProgram">The batch program.</param>
        public void Save(RENVATECBatchProgram batchProgram)
        {
            // Any exception here, including the SmartQualityException that validation throws for a
            // duplicate name, is passed to ThrowException.
            try
            {
                // validate model data
                if (!ValidateBatchProgram(batchProgram))
                {
                    // False means a null batch program, machine or machine batch-program list; the
                    // save ends silently with nothing written.
                    return;
                }

                // save new object
                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);

                // A null object from CreateNewObject ends the save before any property,
                // relationship or commit is added to the container.
                IObject iObject = CreateNewObject(container, batchProgram);
                if (iObject == null)
                {
                    return;
                }
                // Properties are copied onto the new object before the relationships and the
                // commit, so all of them go out in the same container.
                batchProgram.CopyTo(iObject);

                // save the programs and create relationship between programs and batchProgram
                SaveProgramsIntoBatchProgram(container, batchProgram, iObject);

                // create relationship between batchProgram and machine
                CreateRelationship(container, "RENVATECMachineBatchProgram", GetObjectByRENVATECModel(batchProgram.RENVATECMachine), iObject);

                // commit changes
                IObject iObjectCommited = CommitChanges(container, GetClassName(batchProgram));
                // UpdateAfterSave runs only when CommitChanges returns an object; on a null result
                // the model keeps the values it had before the save.
                if (iObjectCommited != null)
                {
                    // update model
                    batchProgram.UpdateAfterSave(iObjectCommited);
                }
            }
            catch (Exception exception)
            {
                // Caught exceptions are routed to ThrowException instead of the log-and-rethrow
                // pattern used by the factory methods.
                ThrowException(exception);
            }
        }

        /// <summary>
        /// Update the specified batch program.
        /// </summary>
        /// <param name="batchProgram">The batch program.</param>
        public void Update(RENVATECBatchProgram batchProgram)
        {
            // Steps run in this order inside one container: properties are rewritten, every
            // existing composition link is removed, the current RENVATECPrograms list is linked
            // again with fresh order values, and container.Commit writes all of it at once.
            try
            {
                // validate model data
                if (!ValidateBatchProgram(batchProgram))
                {
                    // Same silent return as Save when validation fails; a duplicate name still
                    // throws from ValidateBatchProgram.
                    return;
                }

                // update batchProgram
                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);

                // The stored object is found by the model's UID; if none is found the update ends
                // with nothing written.
                IObject iObject = GetObjectByModelUID(batchProgram, false);
                if (iObject == null)
                {
                    return;
                }

                // update the properties
                UpdateProperties(container, batchProgram, iObject);

                // get and delete the programs
                IList<RENVATECProgram> programList = GetProgramsByBatchProgram(iObject);
                // programList comes from GetProgramsByBatchProgram, which drops programs that no
                // longer resolve by name and version, so only resolved programs have their links
                // passed to DeleteRelationship here.
                DeleteProgramsInBatchProgram(container, iObject, programList);

                // save the programs and create relationship between programs and batchProgram
                SaveProgramsIntoBatchProgram(container, batchProgram, iObject);

                // commit changes
                container.Commit();
            }
            catch (Exception exception)
            {
                // Errors from any step, including the delete and re-link, go to ThrowException;
                // Commit is not reached once an exception occurs.
                ThrowException(exception);
            }
        }

        /// <summary>
        /// Delete the specified batch.
        /// </summary>
        /// <param name="batch">The batch.</param>
        public void Delete(RENVATECBatchProgram batch)
        {
            try
            {
                // Delegates to DeleteModel with "Terminated", the same value
                // DeleteProgramsInBatchProgram passes to DeleteRelationship.
                DeleteModel(batch, "Terminated");
            }
            catch (Exception exception)
            {
                ThrowException(exception);
            }
        }

        /// <summary>
        /// Links each program in batchProgram.RENVATECPrograms to objBatch through
        /// RENVATECBatchProgramComposition, with the batch as end 1 and the program as end 2. Save
        /// and Update call it only after the batch object exists in the container; a null model,
        /// list or batch object makes it do nothing.
        /// </summary>
        private void SaveProgramsIntoBatchProgram(ContainerObjectDictionary spfContainer, RENVATECBatchProgram batchProgram, IObject objBatch)
        {
            if (batchProgram == null || batchProgram.RENVATECPrograms == null || objBatch == null)
            {
                return;
            }

            foreach (var program in batchProgram.RENVATECPrograms)
            {
                // Each program's stored object is found with GetObjectByRENVATECModel; when
                // CreateRelationship returns null, no order value is set for that program.
                IRel iRel = CreateRelationship(spfContainer, "RENVATECBatchProgramComposition", objBatch, GetObjectByRENVATECModel(program));
                if (iRel != null)
                {
                    // OrderValue stores the program's position in RENVATECPrograms, which is what lets
                    // GetProgramsByBatchProgram restore the same order. If the list holds the same
                    // program twice, IndexOf returns the first position for both entries, so they
                    // get the same order value.
                    iRel.OrderValue = batchProgram.RENVATECPrograms.IndexOf(program);
                }
            }
        }

        /// <summary>
        /// Removes the RENVATECBatchProgramComposition link from objBatch to each listed program,
        /// passing "Terminated". Update runs it before SaveProgramsIntoBatchProgram so the old
        /// links do not remain beside the new ones; a null batch or a null or empty list returns at
        /// once.
        /// </summary>
        private void DeleteProgramsInBatchProgram(ContainerObjectDictionary spfContainer, IObject objBatch, IList<RENVATECProgram> programs)
        {
            if (objBatch == null || programs == null || programs.Count == 0)
            {
                return;
            }

            foreach (var program in programs)
            {
                DeleteRelationship(spfContainer, "RENVATECBatchProgramComposition", objBatch, GetObjectByRENVATECModel(program), "Terminated");
            }
        }

        /// <summary>
        /// Creates the RENVATEC batch program.
        /// </summary>
        /// <param name="obj">The obj.</param>
        /// <returns></returns>
        private RENVATECBatchProgram CreateRENVATECBatchProgram(IObject obj)
        {
            // Builds the model from the stored object, then fills its program list in saved order.
            // Example: links with OrderValue 2, 0 and 1 to programs C, A and B give the list A, B,
            // C.
            RENVATECBatchProgram batchProgram = new RENVATECBatchProgram(obj);
            batchProgram.RENVATECPrograms = GetProgramsByBatchProgram(obj);
            return batchProgram;
        }

        /// <summary>
        /// Reads the composition links where objBatchProgram is end 1, sorts them by OrderValue and
        /// turns each end-2 object into a program model. A null input gives an empty list.
        /// </summary>
        private IList<RENVATECProgram> GetProgramsByBatchProgram(IObject objBatchProgram)
        {
            try
            {
                IList<RENVATECProgram> programList = new List<RENVATECProgram>();
                if (objBatchProgram == null)
                {
                    return programList;
                }

                IRelDictionary iRelDictionary = objBatchProgram.GetEnd1Relationships().GetRels("RENVATECBatchProgramComposition");
                // Sorted is set to false before Sort is called on the dictionary.
                iRelDictionary.Sorted = false;
                // Sorting by the OrderValue written in SaveProgramsIntoBatchProgram restores the
                // order the list had when it was saved.
                iRelDictionary.Sort("IRel", "OrderValue");
                IObjectEnumerator rs = iRelDictionary.GetEnumerator();
                while (rs.MoveNext())
                {
                    // The relationship's IRel interface gives its end 2, which is the program
                    // object.
                    IObject iObject = (rs.Value.Interfaces["IRel"] as IRel).GetEnd2();
                    if (iObject != null)
                    {
                        // Each related object is looked up again by name and RENVATECProgramVersion. A
                        // program that no longer resolves is skipped, so the list can be shorter
                        // than the relationship count.
                        RENVATECProgram program = GetProgramByName(iObject.Name, iObject.Interfaces["IMMSProgram"].Properties["RENVATECProgramVersion"].ToString());
                        if (program != null)
                        {
                            programList.Add(program);
                        }
                    }
                }

                return programList;
            }
            catch (Exception exception)
            {
                ThrowException(exception);
            }

            // Reached only when ThrowException returns instead of throwing, so callers can get
            // null here rather than a list.
            return null;
        }

        /// <summary>
        /// Returns false for a null batch program, machine or machine batch-program list, which
        /// Save and Update treat as a silent no-op. A name clash with another batch program on the
        /// same machine throws instead of returning false.
        /// </summary>
        private bool ValidateBatchProgram(RENVATECBatchProgram batchProgram)
        {
            // validate model data
            if (batchProgram == null || batchProgram.RENVATECMachine == null || batchProgram.RENVATECMachine.RENVATECBatchPrograms == null)
            {
                return false;
            }

            // Names are compared upper-cased, and the UID test skips the program itself, so an
            // update that keeps its own name passes. Example: saving "line a" when the machine
            // already holds "LINE A" under a different UID throws Dao_RoutineSetExists.
            if (batchProgram.RENVATECMachine.RENVATECBatchPrograms.FirstOrDefault(p => p.Name.ToUpper() == batchProgram.Name.ToUpper() && p.UID != batchProgram.UID) != null)
            {
                // The language is set from _cultureName before Resources.Dao_RoutineSetExists is
                // read for the message.
                RENVATECApplication.Current.SetCurrentLanguage(_cultureName);
                throw new SmartQualityException(Resources.Dao_RoutineSetExists);
            }

            // True only when no other batch program on the machine has the same name, ignoring
            // case.
            return true;
        }

        /// <summary>
        /// Save the RENVATECExceptionRecord
        /// </summary>
        /// <param name="renvatecModel"></param>
        public void Save(RENVATECException renvatecModel)
        {
            // Writes a new exception record and links it to one parent only: the login record when
            // RENVATECLoginKindRecord is set, otherwise the execute record.
            try
            {
                //save new object
                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);

                IObject iObject = CreateNewObject(container, renvatecModel);
                if (iObject == null)
                {
                    return;
                }
                renvatecModel.CopyTo(iObject);

                //Add Relationship
                if (renvatecModel.RENVATECLoginKindRecord != null)
                {
                    // The login record is end 1 and the new exception end 2.
                    CreateRelationship(container, "RENVATECLoginRecordException", GetObjectByRENVATECModel(renvatecModel.RENVATECLoginKindRecord), iObject);
                }
                else
                {
                    // Same direction as the login branch: the execute record is end 1 and the
                    // exception end 2.
                    CreateRelationship(container, "RENVATECExecuteException", GetObjectByRENVATECModel(renvatecModel.RENVATECExecuteRecord), iObject);
                }

                // commit changes
                IObject iObjectCommited = CommitChanges(container, GetClassName(renvatecModel));
                // As with the other saves, the model is refreshed only when the commit returned an
                // object.
                if (iObjectCommited != null)
                {
                    // update model
                    renvatecModel.UpdateAfterSave(iObjectCommited);
                }
            }
            catch (Exception exception)
            {
                ThrowException(exception);
            }
        }

        /// <summary>
        /// Update the RENVATECExceptionRecord
        /// </summary>
        /// <param name="renvatecModel"></param>
        public void Update(RENVATECException renvatecModel)
        {
            // Only properties are rewritten; the link to the login or execute record made at save
            // time is left as it is.
            try
            {
                //update
                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);

                // A UID with no stored object ends the update with nothing written.
                IObject iObject = GetObjectByModelUID(renvatecModel, false);
                if (iObject == null)
                {
                    return;
                }

                // update the properties
                UpdateProperties(container, renvatecModel, iObject);

                // commit changes
                container.Commit();
            }
            catch (Exception exception)
            {
                ThrowException(exception);
            }
        }


        /// <summary>
        /// Get the exception record by uid
        /// </summary>
        /// <param name="strUID"></param>
        /// <returns></returns>
        public RENVATECException GetExceptionRecordByUID(string strUID)
        {
            // A null or empty UID gives null. Otherwise a model holding only the UID serves as the
            // lookup key, and a found object is wrapped in a new model; no match gives null.
            try
            {
                if (string.IsNullOrEmpty(strUID))
                {
                    return null;
                }

                // This model only carries strUID into GetObjectByRENVATECModel and is replaced
                // once the object is found.
                RENVATECException RENVATECExceptionRecord = new RENVATECException(strUID);
                IObject iObject = GetObjectByRENVATECModel(RENVATECExceptionRecord);
                if (iObject == null)
                {
                    return null;
                }

                // The returned model is rebuilt from the stored object, so it holds the saved
                // values, not just the UID.
                RENVATECExceptionRecord = new RENVATECException(iObject);


                return RENVATECExceptionRecord;
            }
            catch (Exception exception)
            {
                ThrowException(exception);
            }

            // Reached only when ThrowException returns instead of throwing.
            return null;
        }

        /// <summary>
        /// Gets or sets the execute record repository.
        /// </summary>
        /// <value>The execute record repository.</value>
        public IList<RENVATECExecuteRecord> ExecuteRecordRepository
        {
            // The first read loads all records through GetExecuteRecords; later reads return that
            // same list, so records saved afterwards through Save(RENVATECExecuteRecord) are not
            // added to it by this property.
            get
            {
                if (_executeRecordRepository == null)
                {
                    _executeRecordRepository = GetExecuteRecords();
                }

                return _executeRecordRepository;
            }
        }

        /// <summary>
        /// Saves the RENVATECExecuteRecord data.
        /// </summary>
        /// <param name="exeRecord">The execute record.</param>
        public void Save(RENVATECExecuteRecord exeRecord)
        {
            // Saves a new execute record and links it, in one container, to its program, machine,
            // login record and MES task, then commits them together.
            try
            {
                // save new object
                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);

                IObject iObject = CreateNewObject(container, exeRecord);
                if (iObject == null)
                {
                    return;
                }

                exeRecord.CopyTo(iObject);

                // The record is end 1 and the program end 2; the machine and MES task links below
                // use the same direction.
                CreateRelationship(container, "RENVATECExecuteProgram", iObject, GetObjectByRENVATECModel(exeRecord.RENVATECProgram));

                CreateRelationship(container, "RENVATECExecuteMachine", iObject, GetObjectByRENVATECModel(exeRecord.RENVATECMachine));

                // Direction is reversed here: the login record is end 1, matching
                // RENVATECLoginRecordException in Save(RENVATECException).
                CreateRelationship(container, "RENVATECLoginRecordExecuteRecord", GetObjectByRENVATECModel(exeRecord.RENVATECLoginKindRecord), iObject);

                CreateRelationship(container, "MESExecuteTask", iObject, GetObjectByRENVATECModel(exeRecord.MESTask));

                // commit changes
                IObject iObjectCommited = CommitChanges(container, GetClassName(exeRecord));
                // The model is refreshed from the committed object only when one is returned.
                if (iObjectCommited != null)
                {
                    // update model
                    exeRecord.UpdateAfterSave(iObjectCommited);
                }
            }
            catch (Exception exception)
            {
                ThrowException(exception);
            }
        }

        /// <summary>
        /// Update the RENVATECExecuteRecord data.
        /// </summary>
        /// <param name="exeRecord">The execute record.</param>
        public void Update(RENVATECExecuteRecord exeRecord)
        {
            // Same lookup, update and commit pattern as Update(RENVATECException); relationships
            // made at save time stay unchanged.
            try
            {
                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);
                // update ExecuteRecord
                IObject iObject = GetObjectByModelUID(exeRecord, false);
                // No stored record for the model's UID means nothing is written.
                if (iObject == null)
                {
                    return;
                }

                // update the properties
                UpdateProperties(container, exeRecord, iObject);

                // commit changes
                container.Commit();
            }
            catch (Exception exception)
            {
                ThrowException(exception);
            }
        }

        /// <summary>
        /// Delete the execute record.
        /// </summary>
        /// <param name="strUID">The STR UID.</param>
        public void DeleteExecuteRecordByUID(string strUID)
        {
            // A model holding only strUID is enough for DeleteModel, which receives "Terminated"
            // like the other deletes.
            try
            {
                RENVATECExecuteRecord defect = new RENVATECExecuteRecord(strUID);

                DeleteModel(defect, "Terminated");
            }
            catch (Exception exception)
            {
                ThrowException(exception);
            }
        }

        /// <summary>
        /// Gets the execute record by UID.
        /// </summary>
        /// <param name="strUID">The STR UID.</param>
        /// <returns></returns>
        public RENVATECExecuteRecord GetExecuteRecordByUID(string strUID)
        {
            // Same UID lookup as GetExceptionRecordByUID: null or empty UID or no match gives
            // null, a match gives a model rebuilt from the stored object.
            try
            {
                if (string.IsNullOrEmpty(strUID))
                {
                    return null;
                }

                RENVATECExecuteRecord exeRecord = new RENVATECExecuteRecord(strUID);
                IObject iObject = GetObjectByRENVATECModel(exeRecord);
                if (iObject == null)
                {
                    return null;
                }

                exeRecord = new RENVATECExecuteRecord(iObject);
                return exeRecord;
            }
            catch (Exception exception)
            {
                ThrowException(exception);
            }

            return null;
        }

        /// <summary>
        /// Gets the execute records.
        /// </summary>
        /// <returns></returns>
        private IList<RENVATECExecuteRecord> GetExecuteRecords()
        {
            // Because the list is created outside the try, records built before a failure are
            // still returned when ThrowException does not throw.
            List<RENVATECExecuteRecord> recordList = new List<RENVATECExecuteRecord>();
            try
            {
                // An empty model is used only to name the interface that
                // FindRENVATECObjectsByInterface searches for.
                RENVATECExecuteRecord exeRecord = new RENVATECExecuteRecord();
                var iObjectList = FindRENVATECObjectsByInterface(exeRecord);
                foreach (IObject obj in iObjectList)
                {
                    // Every found object becomes one model, in the order the search returns them,
                    // with no filtering or sorting.
                    var model = new RENVATECExecuteRecord(obj);
                    recordList.Add(model);
                }
            }
            catch (Exception exception)
            {
                ThrowException(exception);
            }

            return recordList;
        }

        /// <summary>
        /// Exceptions to execute record.
        /// </summary>
        /// <param name="exception">The exception.</param>
        /// <param name="relatedExecute">The related execute.</param>
        /// <returns></returns>
        private RENVATECExecuteRecord ExceptionToExecuteRecord(RENVATECException exception, RENVATECExecuteRecord relatedExecute)
        {
            // Maps an exception to an execute-record row: UID, start time and report note come
            // from the exception, machine and program come from relatedExecute. A null exception
            // gives null; relatedExecute is dereferenced, so it must not be null.
            if (exception == null)
            {
                return null;
            }

            RENVATECExecuteRecord model = new RENVATECExecuteRecord();
            model.UID = exception.UID;
            model.RENVATECMachine = relatedExecute.RENVATECMachine;
            model.RENVATECProgram = relatedExecute.RENVATECProgram;
            model.RENVATECExecuteRecordStartTime = exception.RENVATECExceptionStartTime;
            model.RENVATECExecuteRecordReportNote = exception.RENVATECExceptionContent;
            // Marks the row as built from an exception, which lets a mixed list of real and
            // derived execute records tell them apart.
            model.IsExceptionType = true;
            return model;
        }

        /// <summary>
        /// Gets the report count.
        /// </summary>
        /// <param name="program">The program.</param>
        /// <param name="machine">The machine.</param>
        /// <returns></returns>
        private int GetReportCount(RENVATECProgram program, RENVATECMachine machine)
        {
            // Sums GetRENVATECReportCount over the execute records related to the machine and
            // program. Example: two matching records with counts 3 and 5 give 8. A null argument,
            // a null query result or no matching records gives 0.
            try
            {
                if (program == null || machine == null)
                {
                    return 0;
                }

                QueryRequest request = new QueryRequest(_spfSessionData, false);
                // Both relationship conditions match on Name, not UID, so records are found by the
                // machine and program names.
                request.AddQueryRelDef("RENVATECExecuteMachine", "+", "Name", machine.Name);
                request.AddQueryRelDef("RENVATECExecuteProgram", "+", "Name", program.Name);
                QueryResult queryResult = request.ExecuteQuery();
                if (queryResult == null)
                {
                    return 0;
                }

                int intCount = 0;
                IObjectEnumerator rs = queryResult.IObjectDictionary.GetEnumerator();
                while (rs.MoveNext())
                {
                    IObject iObject = rs.Value;
                    // Only objects with the IMMSExecuteRecord interface are counted; any other
                    // objects in the result are skipped.
                    if (iObject.Interfaces.Contains("IMMSExecuteRecord"))
                    {
                        intCount += GetRENVATECReportCount(iObject);
                    }
                }

                return intCount;
            }
            catch (Exception exception)
            {
                ThrowException(exception);
            }

            // Reached only when ThrowException returns instead of throwing.
            return 0;
        }

        #region Factories Properties

        /// <summary>
        /// Gets the factory production currency list.
        /// </summary>
        /// <value>The factory production currency list.</value>
        public List<string> FactoryProductionCurrencyList
        {
            get
            {
                if (_factoryProductionCurrencyList == null)
                {
                    // Only a non-null result stays cached; a null from the loader leads to another
                    // load on the next read.
                    _factoryProductionCurrencyList = GetFactoryProductionCurrencyList();
                }

                return _factoryProductionCurrencyList;
            }
        }

        #endregion

        #region Factories Operations

        /// <summary>
        /// Gets the factory repository.
        /// </summary>
        /// <value>The factory repository.</value>
        public IList<RENVATECFactory> FactoryRepository
        {
            get
            {
                // Not cached: every read calls GetFactories again, and the result is null when
                // there is no session or no user object.
                return GetFactories();
            }
        }

        /// <summary>
        /// Creates the specified factory.
        /// </summary>
        /// <param name="factory">The factory.</param>
        public void Save(RENVATECFactory factory)
        {
            // The log prefix is built from the declaring type and method name; it is written on
            // entry and on every exit path, including the rethrow.
            string logerInfo = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType.FullName,
                   MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logerInfo);

                // Validation failure is logged and ends the save with nothing written.
                if (!ValidateFactory(factory))
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to validate factory.");
                    logger.LogExit(logerInfo);
                    return;
                }

                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);

                IObject iObjectFactory = CreateNewObject(container, factory);
                if (iObjectFactory == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to create container for factory.");
                    logger.LogExit(logerInfo);
                    return;
                }
                // CopyTo runs before the picture upload, so the picture name is written onto the
                // object again below once the upload has returned the final name.
                factory.CopyTo(iObjectFactory);

                if (!string.IsNullOrEmpty(factory.RENVATECFactoryPictureFile))
                {
                    // A new factory has no earlier picture, so null is passed where Update passes
                    // the cached factory's picture name.
                    factory.RENVATECFactoryPictureFile = UploadPictureFile(factory.FilePath, factory.RENVATECFactoryPictureFile, null);

                    factory.SetRENVATECFactoryPictureFile(iObjectFactory);
                }

                // create relationship to configuration tree
                CreateRelationship(container, "SPFConfigurationTree", _spfSessionData.ConfigurationTop, iObjectFactory);
                // create relationship to configuration status
                CreateRelationship(container, "SPFConfigurationConfigurationStatus", iObjectFactory, _spfObjects.ActiveConfigurationStatus);

                // create vault data
                ConfigFactoryVault(container, iObjectFactory);


                // commit changes
                IObject iObjectCommited = CommitChanges(container, GetClassName(factory));
                // The model is refreshed only when CommitChanges returns an object.
                if (iObjectCommited != null)
                {
                    // update model
                    factory.UpdateAfterSave(iObjectCommited);
                }

                logger.LogExit(logerInfo);
            }
            catch (Exception)
            {
                logger.LogExit(logerInfo);
                // Errors are logged as an exit and rethrown unchanged, not routed to
                // ThrowException.
                throw;
            }
        }

        /// <summary>
        /// Updates the specified factory.
        /// </summary>
        /// <param name="factory">The factory to update.</param>
        public void Update(RENVATECFactory factory)
        {
            string logerInfo = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType.FullName,
                   MethodBase.GetCurrentMethod().Name);
            // An update needs a current factory, because the old picture name comes from
            // _currentRENVATECFactory and the saved values are copied back into it after the
            // commit.
            try
            {
                logger.LogEnter(logerInfo);

                // An update needs a current factory, because the old picture name and the cached
                // copy both come from _currentRENVATECFactory.
                if (!ValidateFactory(factory)
                    || null == _currentRENVATECFactory)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to validate factory.");
                    logger.LogExit(logerInfo);
                    return;
                }

                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);

                // Unlike Save, the stored object is looked up by UID and changed with
                // UpdateProperties instead of CopyTo.
                IObject iObject = GetObjectByModelUID(factory, false);
                if (iObject == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to create container for factory.");
                    logger.LogExit(logerInfo);
                    return;
                }

                // update the picture
                if (factory.RENVATECFilePictureChanged)
                {
                    // Upload happens only when the model flags a changed picture; the returned
                    // name replaces the model's before UpdateProperties runs, so the new name is
                    // what gets stored.
                    factory.RENVATECFactoryPictureFile = UploadPictureFile(factory.FilePath, factory.RENVATECFactoryPictureFile, _currentRENVATECFactory.RENVATECFactoryPictureFile);
                }

                // update the properties
                UpdateProperties(container, factory, iObject);

                // commit change
                container.Commit();

                // Runs only after container.Commit succeeds, so a failed commit leaves the cached
                // factory with its old values.
                _currentRENVATECFactory.CopyProperties(factory);

                logger.LogExit(logerInfo);
            }
            catch (Exception)
            {
                logger.LogExit(logerInfo);
                throw;
            }
        }

        /// <summary>
        /// Deletes the factory.
        /// </summary>
        /// <param name="factory">The factory.</param>
        public void Delete(RENVATECFactory factory)
        {
            string logerInfo = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType.FullName,
                   MethodBase.GetCurrentMethod().Name);
            // The session is switched to ConfigurationTop before DeleteFactoryWithData runs, and
            // that switch is not undone if the delete then fails. _currentRENVATECFactory and
            // _currentObjFactory are not changed here.
            try
            {
                logger.LogEnter(logerInfo);

                // A null factory is logged and returned from before anything is switched or
                // deleted.
                if (null == factory)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory.");
                    logger.LogExit(logerInfo);
                    return;
                }

                // switch the default factory to the configuration top
                SwitchToFactory(_spfSessionData.ConfigurationTop);

                // delete the factory
                DeleteFactoryWithData(factory.UID, "Terminated");
                logger.LogExit(logerInfo);
            }
            catch (Exception)
            {
                logger.LogExit(logerInfo);
                throw;
            }
        }

        /// <summary>
        /// Sets the working factory.
        /// </summary>
        /// <param name="factoryName">Name of the factory.</param>
        public void SetCurrentFactory(string factoryName)
        {
            string logerInfo = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType.FullName,
                   MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logerInfo);

                // A null session is the only case here that throws; an unknown factory name is
                // just logged and returned from, keeping the previous current factory.
                if (null == _spfSessionData)
                {
                    logger.LogInfo("[LOG INFO RETURN] No login data for SPF connection.");
                    RENVATECApplication.Current.SetCurrentLanguage(_cultureName);
                    throw new SmartQualityException(Resources.Dao_NoLoginData);
                }

                // get the object of the given factory by its name
                IObject iObjectFactory = GetObjectByModelName(factoryName, new RENVATECFactory());
                if (null == iObjectFactory)
                {
                    logger.LogInfo("[LOG INFO RETURN] Could not retrieve or create factory.");
                    logger.LogExit(logerInfo);
                    return;
                }

                // commit & create a new active session with the spf session model of the new factory
                SwitchToDefaultFactory(factoryName, true);
                // Both cached values change only after SwitchToDefaultFactory returns, so an
                // exception from it keeps the previous factory object and model.
                _currentObjFactory = iObjectFactory;

                // cache factory
                _currentRENVATECFactory = GetFactoryByName(factoryName);

                logger.LogExit(logerInfo);
            }
            catch (Exception)
            {
                logger.LogExit(logerInfo);
                throw;
            }
        }

        /// <summary>
        /// Gets the factories with their machines.
        /// </summary>
        /// <returns>The factories sorted by name</returns>
        public IList<RENVATECFactory> GetUserFactoryNames()
        {
            string logerInfo = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType.FullName,
                   MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logerInfo);

                // Get the file factory.config.xml
                XmlDocument document = RENVATECGetFactoryData();
                // The document is expected to have a root whose first child is Factories, holding
                // Factory elements with a Name attribute, each holding Machine elements with a
                // Name attribute. Only these names are read.
                if (document == null || document.DocumentElement == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory name.");
                    logger.LogExit(logerInfo);
                    return null;
                }

                // <Factories>
                XmlNodeList factories = document.DocumentElement.ChildNodes;
                XmlNode factoryNode = null;
                if (factories.Count > 0)
                {
                    // Only the root's first child is examined, so a comment or any other node in
                    // that position makes the method return null.
                    factoryNode = factories[0];
                }

                if (factoryNode == null || factoryNode.Name != "Factories")
                {
                    logger.LogInfo("[LOG INFO RETURN] Null or incorrectly named factory node.");
                    logger.LogExit(logerInfo);
                    return null;
                }

                // watch the loop sequence, for getting the subfactory from machine
                List<RENVATECFactory> resultList = new List<RENVATECFactory>();
                foreach (XmlNode factory in factoryNode.ChildNodes)
                {
                    // Nodes not named Factory are skipped; each Factory element needs a Name
                    // attribute for the read below.
                    if (factory.Name != "Factory") continue;

                    RENVATECFactory factoryModel = new RENVATECFactory();
                    factoryModel.Name = ((XmlElement)factory).Attributes["Name"].Value;

                    // add this item to factory list
                    resultList.Add(factoryModel);

                    // store the machine and its child under the current factory node
                    List<RENVATECMachine> machineList = new List<RENVATECMachine>();
                    foreach (XmlNode ichild in factory.ChildNodes)
                    {
                        // Only Machine children are read, and each model gets just its name; other
                        // child nodes are ignored.
                        if (ichild.Name != "Machine") continue;

                        RENVATECMachine machineModel = new RENVATECMachine();
                        machineModel.Name = ((XmlElement)ichild).Attributes["Name"].Value;

                        machineList.Add(machineModel);
                    }

                    // sort the machine list
                    factoryModel.RENVATECMachines = machineList.OrderBy(p => p.Name).ToList();
                }

                logger.LogExit(logerInfo);
                // Factories are sorted by name before returning. Example: factories "B" and "A"
                // are returned as "A", "B", each with its machines already sorted.
                return resultList.OrderBy(p => p.Name).ToList();
            }
            catch (Exception)
            {
                logger.LogExit(logerInfo);
                throw;
            }
        }

        /// <summary>
        /// Gets the current factory UID.
        /// </summary>
        /// <returns></returns>
        public string GetCurrentFactoryUID()
        {
            string logerInfo = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType.FullName,
                   MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logerInfo);

                // Null until SetCurrentFactory or GetCurrentFactory has cached a factory.
                string factoryUID = (null == _currentRENVATECFactory) ? null : _currentRENVATECFactory.UID;

                logger.LogExit(logerInfo);
                return factoryUID;
            }
            catch (Exception)
            {
                logger.LogExit(logerInfo);
                throw;
            }
        }

        /// <summary>
        /// Gets current factory model
        /// </summary>
        /// <param name="factoryName"></param>
        /// <returns></returns>
        public RENVATECFactory GetCurrentFactory(string factoryName)
        {
            string logerInfo = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType.FullName,
                   MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logerInfo);

                // A null or empty name is logged and gives null without switching the session.
                if (string.IsNullOrEmpty(factoryName))
                {
                    logger.LogInfo("[LOG INFO RETURN] Null factory name.");
                    logger.LogExit(logerInfo);
                    return null;
                }

                // The session is switched to factoryName on every call, even when the cached
                // factory already has that name.
                SwitchToDefaultFactory(factoryName, true);
                // The cache is reloaded when it is empty or holds a factory other than factoryName.
                if (_currentRENVATECFactory == null || _currentRENVATECFactory.Name != factoryName)
                {
                    _currentRENVATECFactory = GetFactoryByName(factoryName);
                }

                logger.LogExit(logerInfo);
                return _currentRENVATECFactory;
            }
            catch (Exception)
            {
                logger.LogExit(logerInfo);
                throw;
            }
        }

        /// <summary>
        /// Gets the list working subfactories.
        /// </summary>
        /// <param name="factoryUid">The factory UID.</param>
        /// <returns></returns>
        public IList<RENVATECSubFactory> GetSubFactories(string factoryUid)
        {
            string logerInfo = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType.FullName,
                   MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logerInfo);

                // Filled only from the relationship read below; an empty list is returned when
                // that read gives no dictionary.
                IList<RENVATECSubFactory> subfactories = new List<RENVATECSubFactory>();

                IObjectDictionary objectDictionary = null;
                // _currentRENVATECFactory must be set before this check runs, because it is
                // dereferenced even when factoryUid is empty. A matching or empty UID reads the
                // top-level factory relationship. Any other UID is treated as a sub-factory and
                // reads its child sub-factories.
                if (string.IsNullOrEmpty(factoryUid) || _currentRENVATECFactory.UID == factoryUid)
                {
                    // Factory level, the null factoryUid means on run testing when user login
                    objectDictionary = GetEnd2Objects(_currentObjFactory, "RENVATECFactorySubFactories", ExpandRelationSource.EndTwo);
                }
                else
                {
                    // A RENVATECFactory model is used here only to carry factoryUid into the
                    // object lookup.
                    objectDictionary = GetEnd2Objects(GetObjectByModelUID(new RENVATECFactory(factoryUid), false), "RENVATECSubFactorySubFactories", ExpandRelationSource.EndTwo);
                }

                if (null == objectDictionary)
                {
                    logger.LogExit(logerInfo);
                    return subfactories;
                }

                IObjectEnumerator objectEnumerator = objectDictionary.GetEnumerator();
                while (objectEnumerator.MoveNext())
                {
                    IObject iObject = objectEnumerator.Value;
                    // Only direct children of class RENVATECSubFactory are kept. Machines and other
                    // related objects are skipped, and no deeper levels are read.
                    if (iObject == null || iObject.ClassDefinitionUID != "RENVATECSubFactory")
                    {
                        continue;
                    }

                    // Each kept object becomes one model, in the order the relationship dictionary
                    // enumerates them.
                    RENVATECSubFactory subfactory = new RENVATECSubFactory(iObject);
                    subfactories.Add(subfactory);
                }

                logger.LogExit(logerInfo);
                return subfactories;
            }
            catch (Exception)
            {
                logger.LogExit(logerInfo);
                throw;
            }
        }

        /// <summary>
        /// Gets the subfactories tree.
        /// </summary>
        /// <param name="factoryUid">The factory UID.</param>
        /// <returns></returns>
        public Dictionary<string, RENVATECSubFactory> GetSubFactoriesTree(string factoryUid)
        {
            // Loads the factory trees with RENVATECGetAllMachinesInFactoryTrees and passes each
            // top-level SPFPlant entry to the overload taking a StructuredObject, which adds to
            // the shared dictionary by ref. A null or empty collection gives an empty dictionary.
            string logerInfo = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType.FullName,
                   MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logerInfo);

                Dictionary<string, RENVATECSubFactory> currentSubFactoryTree = new Dictionary<string, RENVATECSubFactory>();

                // get subfactory tree and then machines
                StructuredObjectCollection collection = RENVATECGetAllMachinesInFactoryTrees(factoryUid);
                if (collection == null || collection.Count == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] No report data found.");
                    logger.LogExit(logerInfo);
                    return currentSubFactoryTree;
                }

                foreach (StructuredObject structObject in collection)
                {
                    // Top-level entries of any class other than SPFPlant are skipped and not
                    // passed to the overload.
                    if (structObject.IObject.ClassDefinitionUID != "SPFPlant")
                    {
                        continue;
                    }

                    GetSubFactoriesTree(structObject, ref currentSubFactoryTree);
                }

                logger.LogExit(logerInfo);
                return currentSubFactoryTree;
            }
            catch (Exception)
            {
                logger.LogExit(logerInfo);
                throw;
            }
        }

        /// <summary>
        /// Gets the subfactories tree using machine uid
        /// </summary>
        /// <param name="machineUid"></param>
        /// <returns></returns>
        public IList<RENVATECSubFactory> GetSubFactoryTreeByMachine(string machineUid)
        {
            // Walks upward from the machine: first to the sub-factory that holds it through
            // RENVATECSubFactoryMachines, then through RENVATECSubFactorySubFactories parents.
            // Example: machine M in S3, S3 under S2, S2 under S1 gives S3, S2, S1, nearest first.
            if (string.IsNullOrEmpty(machineUid))
            {
                return null;
            }

            var objMachine = GetObjectByModelUID(new RENVATECMachine(machineUid), false);
            var objSubFactory = GetRelationshipEnd1("RENVATECSubFactoryMachines", objMachine, "RENVATECSubFactory", ExpandRelationSource.Neither);
            // A machine with no holding sub-factory gives null, like an empty UID, not an empty
            // list.
            if (objSubFactory == null)
            {
                return null;
            }

            IList<RENVATECSubFactory> subfactories = new List<RENVATECSubFactory>();
            subfactories.Add(new RENVATECSubFactory(objSubFactory));
            var obj = GetRelationshipEnd1("RENVATECSubFactorySubFactories", objSubFactory, "RENVATECSubFactory", ExpandRelationSource.Neither);
            // The walk ends when GetRelationshipEnd1 finds no further RENVATECSubFactory parent
            // for the last sub-factory added.
            while (obj != null)
            {
                subfactories.Add(new RENVATECSubFactory(obj));
                obj = GetRelationshipEnd1("RENVATECSubFactorySubFactories", obj, "RENVATECSubFactory", ExpandRelationSource.Neither);
            }

            return subfactories;
        }

        /// <summary>
        /// Gets the machines in factory tree.
        /// </summary>
        /// <param name="factoryUid">The factory UID.</param>
        /// <returns></returns>
        public IList<RENVATECMachine> GetMachinesInFactoryTree(string factoryUid)
        {
            // Same shape as GetSubFactoriesTree: each top-level SPFPlant entry is passed to the
            // overload taking a StructuredObject, which adds machines to the shared list by ref.
            string logerInfo = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType.FullName,
                   MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logerInfo);

                IList<RENVATECMachine> machines = new List<RENVATECMachine>();

                // get subfactory tree and then machines
                StructuredObjectCollection collection = RENVATECGetAllMachinesInFactoryTrees(factoryUid);
                // A null or empty collection gives an empty list, not null.
                if (collection == null || collection.Count == 0)
                {
                    logger.LogInfo("[LOG INFO RETURN] No report data found.");
                    logger.LogExit(logerInfo);
                    return machines;
                }

                foreach (StructuredObject structObject in collection)
                {
                    if (structObject.IObject.ClassDefinitionUID != "SPFPlant")
                    {
                        continue;
                    }

                    GetMachinesInFactoryTree(structObject, ref machines);
                }

                logger.LogExit(logerInfo);
                return machines;
            }
            catch (Exception)
            {
                logger.LogExit(logerInfo);
                throw;
            }
        }

        /// <summary>
        /// Gets the factories.
        /// </summary>
        /// <returns></returns>
        private IList<RENVATECFactory> GetFactories()
        {
            string logerInfo = string.Format(Resources.RENVATECLoggerAPIBaseFormat, MethodBase.GetCurrentMethod().ReflectedType.FullName,
                   MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(logerInfo);

                // Returns null, not an empty list, when there is no session or the session user
                // has no object; FactoryRepository hands that null to its callers.
                if (null == _spfSessionData || null == _spfSessionData.User.IObject)
                {
                    logger.LogInfo("[LOG INFO RETURN] SPF session not active.");
                    logger.LogExit(logerInfo);
                    return null;
                }

                // get factory restriction data depending on whether user is on level 3 or higher
                IObject iObjectUser = _spfSessionData.User.IObject;
                // A user whose RENVATECUserFactoryRestriction flag is true gets only
                // GetUserAccessibleFactories; every other user gets GetAllFactories.
                if (iObjectUser.Interfaces["IMMSUser"].Properties["RENVATECUserFactoryRestriction"].ToBoolean())
                {
                    logger.LogExit(logerInfo);
                    return GetUserAccessibleFactories(iObjectUser);
                }

                logger.LogExit(logerInfo);
                return GetAllFactories();
            }
            catch (Exception)
            {
                logger.LogExit(logerInfo);
                throw;
            }
        }

        #endregion
    }
}
