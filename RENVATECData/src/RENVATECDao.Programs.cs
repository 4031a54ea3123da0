/*
 * Reads and writes program records in the store and keeps them in the in-memory list
 * _programRepository. Every lookup checks that list first, then queries the store and adds what it
 * finds. Writes are staged in a ContainerObjectDictionary built over the shared _spfSessionData
 * and reach the store only when that container is committed. Helpers such as
 * CreateProgramMachineRel and UpdateProgramFactoryRels only stage changes and leave the commit to
 * their caller. Save and the program Update validate first, upload any picture file, write the
 * properties, commit, and only then touch the cache. Every method except Update(RENVATECProb) logs
 * entry and exit with one prebuilt text, including on each early return and before rethrowing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using RENVATEC.Models;
using RENVATECProperties = RENVATECStrings.Properties;
using SPF.Client;
using SPF.Client.Common;
using SPF.Client.Administration;
using SPF.Client.Authentication;
using SPF.Client.EngineServices;
using SPF.Client.Metadata;
using SPF.Client.Process.Core;
using SPF.Client.Process.DataModels;
using SPF.Client.Process.Enterprise;
using SPF.Client.Process.Enterprise.Extender;
using SPF.Client.Process.Integration;
using SPF.Client.Process.Runtime;
using SPF.Client.Schema;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.QuickSchema;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        #region Public Methods

        /// <summary>
        /// Updates an RENVATECProb in place. If no store object has the model's UID, it returns silently
        /// and nothing is committed.
        /// </summary>
        public void Update(RENVATECProb renvatecProb)
        {
            // Unlike the program methods below, this one does not rethrow itself; any exception is
            // handed to ThrowException, so what the caller sees depends on that method.
            try
            {
                // The container stages changes against the shared session; nothing reaches the
                // store until Commit below.
                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);
                // A null result is treated as "no such object", which is the silent-return case in
                // the summary.
                IObject obj = GetObjectByModelUID(renvatecProb);
                if (obj == null)
                {
                    return;
                }

                // Properties are staged first so that the single Commit below writes them
                // together.
                UpdateProperties(container, renvatecProb, obj);
                container.Commit();
            }           
            catch (Exception ex)
            {                
                ThrowException(ex);
            }            
        }

        public void Save(RENVATECProgram program)
        {
            // ReflectedType can be null, so the null guard puts an empty string into the format
            // instead of failing before logging starts.
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            // baseLogText is built once and reused by LogEnter and every LogExit, so entry and
            // exit lines for one call always carry the same text.
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                // LogEnter sits inside the try, so the catch logs an exit even when logging or
                // validation throws.
                logger.LogEnter(baseLogText);

                // ValidateProgram returns false only for a null program; a duplicate name makes it
                // throw instead, and that exception leaves Save through the catch below.
                if (!ValidateProgram(program))
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to validate program.");
                    logger.LogExit(baseLogText);
                    return;
                }

                // A fresh container per call keeps this save's staged objects apart from those of
                // other methods sharing _spfSessionData.
                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);
                // A null object means nothing was created, so the method returns before any
                // upload, commit or caching.
                IObject pgmObject = CreateNewObject(container, program);
                if (pgmObject == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null container for program.");
                    logger.LogExit(baseLogText);
                    return;
                }

                // The picture is uploaded only when a file name is set, and the value returned by
                // UploadPictureFile replaces the property. This must happen before CopyTo so that
                // the stored object receives the uploaded value rather than the local name.
                if (!(string.IsNullOrEmpty(program.RENVATECProgramPictureFile)))
                {
                    program.RENVATECProgramPictureFile =
                    UploadPictureFile(program.FilePath, program.RENVATECProgramPictureFile);
                };

                // CopyTo writes the model's values onto the newly created object while it is still
                // only staged in the container.
                program.CopyTo(pgmObject);
                // CommitChanges is given the class name of the model; its result may be null, in
                // which case the model is not refreshed.
                IObject obj = CommitChanges(container, GetClassName(program));
                if (obj != null)
                {
                    // UpdateAfterSave lets the model take values from the committed object, so the
                    // instance placed in the cache below reflects the stored state.
                    program.UpdateAfterSave(obj);
                }

                // This runs even when CommitChanges returned null. If the cache already holds a
                // program with the same Name and RENVATECProgramVersion, the argument is not
                // added, and the returned cached instance is ignored here.
                AddProgramToRepository(program);
                logger.LogExit(baseLogText);
            }
            catch (Exception Ex)
            {
                // Exit is logged before the bare throw, which rethrows with the original stack
                // trace.
                logger.LogExit(baseLogText);
                throw;
            }
        }

        public void Update(RENVATECProgram program)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                // Validation runs against the cache; for a program already cached under its own
                // UID, the duplicate check skips that entry because it compares UIDs.
                if (!ValidateProgram(program))
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to validate program.");
                    logger.LogExit(baseLogText);
                    return;
                }

                // renvatecProgram is the cached instance. Changes are copied into it after commit so
                // cached readers see them.
                RENVATECProgram renvatecProgram = GetProgramByUID(program.UID);
                // Null comes back for an empty UID or when neither the cache nor the store has the
                // UID, and then nothing is written.
                if (renvatecProgram == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to get program by UID.");
                    logger.LogExit(baseLogText);
                    return;
                }

                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);
                // The store object is looked up separately from the cached model, and both must
                // exist before any change is staged.
                var objProgram = GetObjectByModelUID(program);
                if (objProgram == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to get object model by UID.");
                    logger.LogExit(baseLogText);
                    return;
                }

                    // The upload runs only when RENVATECFilePictureChanged is set. The cached
                    // instance's picture file name is passed as the third argument, and it still
                    // holds the old value because CopyProperties runs only after the commit.
                    if (program.RENVATECFilePictureChanged)
                    {
                        program.RENVATECProgramPictureFile =
                        UploadPictureFile(program.FilePath, program.RENVATECProgramPictureFile, renvatecProgram.RENVATECProgramPictureFile);
                    }

                // The incoming model's properties are staged onto the store object, then written
                // by the Commit on the next line.
                UpdateProperties(container, program, objProgram);
                container.Commit();

                // The cache is updated only after Commit returns, so a failed commit throws past
                // this line and leaves the cached instance unchanged.
                renvatecProgram.CopyProperties(program);

                logger.LogExit(baseLogText);
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        public void Delete(RENVATECProgram program)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                // A null program is only logged; unlike Save and Update, this method does not call
                // ValidateProgram.
                if (program == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null program.");
                    logger.LogExit(baseLogText);
                    return;
                }

                // GetProgramByUID may itself load an uncached program from the store and add it to
                // the cache. For example, on a cache miss with a store hit, the program is added
                // and then immediately removed by the block below.
                RENVATECProgram renvatecProgram = GetProgramByUID(program.UID);
                if ((renvatecProgram != null)&&(_programRepository != null))
                {
                    // Contains and Remove use the list's equality for RENVATECProgram on the
                    // instance returned by GetProgramByUID.
                    if (_programRepository.Contains(renvatecProgram))
                    {
                        _programRepository.Remove(renvatecProgram);
                    }
                }

                // DeleteModel runs whether or not a cache entry was found or removed.
                DeleteModel(program);

                logger.LogExit(baseLogText);
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        public RENVATECProgram GetProgramByName(string proName, string programVersion)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                RENVATECProgram newProgram = null;
                if (_programRepository != null)
                {
                    // The cache match uses exact, case-sensitive Name equality. A null or empty
                    // programVersion matches any version, and the first entry in list order wins.
                    // For example, with "A" v1 and "A" v2 cached and no version given, whichever
                    // was added first is returned.
                    newProgram = _programRepository.FirstOrDefault(p =>
                        p.Name == proName
                        && (string.IsNullOrEmpty(programVersion) || p.RENVATECProgramVersion == programVersion));
                }
                if (newProgram != null)
                {
                    logger.LogExit(baseLogText);
                    return newProgram;
                }

                // The store lookup uses only the name; programVersion is not passed. A new
                // RENVATECProgram is supplied alongside the name.
                IObject obj = GetObjectByModelName(proName, new RENVATECProgram());
                if (obj != null)
                {
                    newProgram = new RENVATECProgram(obj);
                    // The new instance is returned even when AddProgramToRepository keeps an
                    // existing entry with the same Name and version instead of adding it.
                    AddProgramToRepository(newProgram);
                }

                logger.LogExit(baseLogText);
                return newProgram;
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        public void UploadProgramFiles(RENVATECProgram program, List<RENVATECFile> files)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                // Either argument being null ends the call before any store lookup.
                if ((program == null) || (files == null))
                {
                    logger.LogInfo("[LOG INFO RETURN] Program or files are null.");
                    logger.LogExit(baseLogText);
                    return;
                }

                ContainerObjectDictionary container = new ContainerObjectDictionary(ref _spfSessionData);
                var objProgram = GetObjectByModelUID(program);
                if (objProgram == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to get object by model UID.");
                    logger.LogExit(baseLogText);
                    return;
                }

                // An empty list is assigned so the loop below can iterate a program that has no
                // files yet.
                if (program.RENVATECFiles == null)
                {
                    program.RENVATECFiles = new List<RENVATECFile>();
                }

                // Files flagged IsNew are saved below. Files not flagged are the ones the caller
                // wants to keep, and they are matched by FileName only.
                List<RENVATECFile> newFiles = files.Where(p => p.IsNew).ToList();
                List<RENVATECFile> existingFiles = files.Where(p => !p.IsNew).ToList();
                List<RENVATECFile> filesToDelete = new List<RENVATECFile>();
                // Each current program file whose FileName is missing from the kept files is
                // marked for deletion. For example, with program files a and b, and files holding
                // kept a and new c, b is deleted, c is saved and a is left alone. A new file
                // sharing a current file's name does not protect the current one.
                foreach (RENVATECFile file in program.RENVATECFiles)
                {
                    if (existingFiles.FirstOrDefault(p => p.FileName == file.FileName) == null)
                    {
                        filesToDelete.Add(file);
                    }
                }

                foreach (RENVATECFile file in filesToDelete)
                {
                    // Relationship deletions are staged in the same container as the new files, so
                    // the single Commit below applies both.
                    DeleteFileRelationship(container, objProgram, file.FileName);
                }

                foreach (RENVATECFile file in newFiles)
                {
                    // Each new file is saved against the RENVATECVault with type General. IsNew is
                    // cleared as each file is staged, before Commit runs.
                    Save(file, container, objProgram, _spfObjects.RENVATECVault, RENVATECFileType.General);
                    file.IsNew = false;
                }

                container.Commit();
                // After the commit the in-memory list is replaced with the General files read back
                // from the store object, so it reflects what was actually stored.
                program.RENVATECFiles = GetRENVATECFiles(objProgram, RENVATECFileType.General);

                logger.LogExit(baseLogText);
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        public string GetPartGUIDByRoutine(RENVATECProgram program)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                // The store object is looked up by the model's UID and passed, possibly null, to
                // the IObject overload, which produces the result.
                string partGUID = GetPartGUIDByRoutine(GetObjectByModelUID(program));

                logger.LogExit(baseLogText);
                return partGUID;
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

#endregion Public Methods

#region Private Methods
        private void AddPrograms(IList<RENVATECProgram> programs)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);
                
                // The store is queried with an empty RENVATECProgram. Each object found whose UID
                // is not already in programs is added as a new model, so repeated calls do not add
                // duplicates. Only the list passed in is changed.
                IList<IObject> lstObj = FindRENVATECObjectsByInterface(new RENVATECProgram());
                foreach (IObject obj in lstObj)
                {
                    if (programs.FirstOrDefault(p => p.UID == obj.UID) == null)
                    {
                        RENVATECProgram program = new RENVATECProgram(obj);
                        programs.Add(program);
                    }
                }

                logger.LogExit(baseLogText);
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        /// <summary>
        /// Adds the program to the cache unless one with the same Name and RENVATECProgramVersion
        /// exists. Returns the cached instance, which may not be the argument.
        /// </summary>
        private RENVATECProgram AddProgramToRepository(RENVATECProgram program)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);
                
                // The cache is created lazily, so any method that reads _programRepository must
                // cope with null until the first add.
                if (_programRepository == null)
                {
                    _programRepository = new List<RENVATECProgram>();
                }

                // The key is Name plus RENVATECProgramVersion, compared case-sensitively. This
                // differs from ValidateProgram, which compares upper-cased names and
                // VersionNumber, and from the UID lookups elsewhere.
                RENVATECProgram tmpProgram = _programRepository.FirstOrDefault(p =>
                    p.Name == program.Name
                    && p.RENVATECProgramVersion == program.RENVATECProgramVersion);

                if (tmpProgram == null)
                {
                    _programRepository.Add(program);
                    tmpProgram = program;
                }

                logger.LogExit(baseLogText);
                return tmpProgram;
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        private RENVATECProgram GetProgramByUID(string proUID)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);
                
                // An empty UID returns null without touching the cache or the store.
                if (string.IsNullOrEmpty(proUID))
                {
                    logger.LogInfo("[LOG INFO RETURN] Null or empty program UID.");
                    logger.LogExit(baseLogText);
                    return null;
                }

                RENVATECProgram newProgram = null;
                if (_programRepository != null)
                {
                    // The cache is searched by UID first; only a miss leads to a store query.
                    newProgram = _programRepository.FirstOrDefault(p => p.UID == proUID);
                }
                if (newProgram != null)
                {
                    logger.LogExit(baseLogText);
                    return newProgram;
                }

                // A model built from the UID alone is enough for GetObjectByModelUID to find the
                // store object.
                IObject obj = GetObjectByModelUID(new RENVATECProgram(proUID));
                if (obj != null)
                {
                    newProgram = new RENVATECProgram(obj);
                    // If the cache already holds a different program with the same Name and
                    // version, this instance is not cached. The next call for this UID then
                    // queries the store again.
                    AddProgramToRepository(newProgram);
                }

                logger.LogExit(baseLogText);
                return newProgram;
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        private RENVATECProgram GetProgramByObject(IObject objModel, ExpandRelationSource ptSource = ExpandRelationSource.ldsUndefined)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);
                
                // Objects whose class is not the program class return null, so a caller can pass
                // related objects of any class.
                if ((objModel == null) || (objModel.ClassDefinitionUID != this.GetClassName(new RENVATECProgram())))
                {
                    logger.LogInfo("[LOG INFO RETURN] Obj model is null or invalid class definition UID.");
                    logger.LogExit(baseLogText);
                    return null;
                }

                RENVATECProgram newProgram = null;
                if (_programRepository != null)
                {
                    newProgram = _programRepository.FirstOrDefault(p => p.UID == objModel.UID);
                }
                // For ldsEnd1Relationship the cached entry is discarded, and a fresh instance is
                // built from objModel and cached. For example, with UID X cached, the old instance
                // is removed and a new one returned. Any other source reuses the cached instance.
                // The repository is non-null here whenever newProgram is, because only a cache hit
                // sets it.
                if (ptSource == ExpandRelationSource.ldsEnd1Relationship)
                {
                    if (newProgram != null)
                    {
                        _programRepository.Remove(newProgram);
                        newProgram = null;
                    }
                }
                if (newProgram != null)
                {
                    logger.LogExit(baseLogText);
                    return newProgram;
                }

                // On a miss, or after the removal above, the model is built directly from the
                // given object, not re-read by UID.
                newProgram = new RENVATECProgram(objModel);
                AddProgramToRepository(newProgram);
                logger.LogExit(baseLogText);
                return newProgram;
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        private IObject GetProgramObjectByUID(string proUID)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);
                if (string.IsNullOrEmpty(proUID))
                {
                    logger.LogInfo("[LOG INFO RETURN] Null or empty program UID.");
                    logger.LogExit(baseLogText);
                    return null;
                }

                // The model comes from the cache or the store. Its store object is then looked up
                // a second time by UID, so a cached program whose object no longer exists yields
                // null.
                RENVATECProgram newProgram = GetProgramByUID(proUID);
                if (newProgram != null)
                {
                    logger.LogExit(baseLogText);
                    return GetObjectByModelUID(newProgram);
                }

                logger.LogInfo("[LOG INFO RETURN] Could not find program UID.");
                logger.LogExit(baseLogText);
                return null;
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        private List<string> DownloadFileUrls(IObject objProgram)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);
                
                List<string> files = new List<string>();
                // URLs are collected in a fixed order: all General files, then the one Program
                // file, then the one CAD file. For example, two General files plus a Program file
                // and no CAD file give three URLs.
                IList<ISPFFile> tmpFiles = GetAttachedFileObjects(objProgram, RENVATECFileType.General);
                if (tmpFiles != null)
                {
                    foreach (ISPFFile file in tmpFiles)
                    {
                        // IgnoreConfig is raised on the shared session only around PrepareForView
                        // and lowered again before the URL is read, so later calls on the session
                        // run with it false.
                        _spfSessionData.IgnoreConfig = true;
                        file.PrepareForView();
                        _spfSessionData.IgnoreConfig = false;
                        files.Add(file.URL);
                    }
                }

                // Only a single Program file and a single CAD file are taken; a null result is
                // skipped and adds no entry.
                var tmpobj = GetAttachedFileObject(objProgram, RENVATECFileType.Program);
                if (tmpobj != null)
                {
                    _spfSessionData.IgnoreConfig = true;
                    tmpobj.PrepareForView();
                    _spfSessionData.IgnoreConfig = false;
                    files.Add(tmpobj.URL);
                }

                var tmpCadobj = GetAttachedFileObject(objProgram, RENVATECFileType.CAD);
                if (tmpCadobj != null)
                {
                    _spfSessionData.IgnoreConfig = true;
                    tmpCadobj.PrepareForView();
                    _spfSessionData.IgnoreConfig = false;
                    files.Add(tmpCadobj.URL);
                }


                logger.LogExit(baseLogText);
                return files;
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        /// <summary>
        /// Returns the URL of the first attached object of class RENVATECFile in the file composition
        /// relationships.
        /// </summary>
        private string DownloadFiles(IObject objProgram)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);
                // Only End2 relationships of type SPFFileComposition are walked. The result is
                // cast with as, so it must be an IObjectDictionary to be enumerated.
                IObjectEnumerator ioe = (objProgram.GetEnd2Relationships().GetRels("SPFFileComposition") as IObjectDictionary).GetEnumerator();
                while (ioe.MoveNext())
                {
                    // The class is tested on each relationship's End1. The first match in
                    // enumeration order wins, and the loop stops there.
                    IRel rel = ioe.Value.Interfaces["IRel"] as IRel;
                    IObject end1 = rel.GetEnd1();
                    if (end1.ClassDefinitionUID == "RENVATECFile")
                    {
                        ISPFFile file = (end1.Interfaces["ISPFFile"] as ISPFFile);
                        // Unlike DownloadFileUrls, PrepareForView is called here without setting
                        // IgnoreConfig.
                        file.PrepareForView();
                        logger.LogExit(baseLogText);
                        return file.URL;
                    }
                }
                // Thrown when no RENVATECFile is attached. The catch below logs exit and rethrows it to
                // the caller.
                throw new Exception("There is no file in this routine.");
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        /// <summary>
        /// The machine is End1 and the program End2 of RENVATECMachinePrograms. The relationship is
        /// staged in spfContainer; the caller commits.
        /// </summary>
        private void CreateProgramMachineRel(ContainerObjectDictionary spfContainer, RENVATECProgram program, RENVATECMachine machine)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                // Both models are resolved through GetObjectByRENVATECModel. The machine is passed
                // before the program, which matches the End1/End2 roles in the summary.
                IObject IObjProgram = GetObjectByRENVATECModel(program);
                IObject IObjMachine = GetObjectByRENVATECModel(machine);
                CreateRelationship(spfContainer, "RENVATECMachinePrograms", IObjMachine, IObjProgram);

                logger.LogExit(baseLogText);
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        private void DeleteProgramMachineRel(ContainerObjectDictionary spfContainer, RENVATECProgram program, RENVATECMachine machine)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                // Both ends are resolved the same way as in CreateProgramMachineRel, keeping the
                // machine-then-program order. The relationship is staged with "Terminated" as the
                // last argument, and the caller commits.
                IObject IObjProgram = GetObjectByRENVATECModel(program);
                IObject IObjMachine = GetObjectByRENVATECModel(machine);
                DeleteRelationship(spfContainer, "RENVATECMachinePrograms", IObjMachine, IObjProgram, "Terminated");

                logger.LogExit(baseLogText);
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        private void SetProgramFiles(RENVATECProgram program)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                // Nothing is written here; the method only reads the store object and replaces the
                // model's file list.
                var objProgram = GetObjectByModelUID(program);
                if (objProgram == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null program.");
                    logger.LogExit(baseLogText);
                    return;
                }

                // GetRENVATECFiles is called without a file type here, whereas UploadProgramFiles
                // passes RENVATECFileType.General, so the two may fill RENVATECFiles differently.
                program.RENVATECFiles = GetRENVATECFiles(objProgram);

                logger.LogExit(baseLogText);
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        private bool ValidateProgram(RENVATECProgram program)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);
                
                // A null program is the only case that returns false; every other outcome is true
                // or an exception.
                if (program == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null program.");
                    logger.LogExit(baseLogText);
                    return false;
                }

                // With no cache, or for an upgrade version, the duplicate-name check is skipped
                // and the program is accepted.
                if ((this._programRepository == null) || (program.IsUpgradeVersion))
                {
                    logger.LogInfo("[LOG INFO RETURN] Null program repository or program is upgrade version.");
                    logger.LogExit(baseLogText);
                    return true;
                }

                // A duplicate has the same name ignoring case, a different UID and the same
                // VersionNumber. For example, with "Drill" UID 1 version 2 cached, "DRILL" UID 2
                // version 2 throws, version 3 passes, and UID 1 itself passes.
                var other = this._programRepository.FirstOrDefault(p => p.Name.ToUpper() == program.Name.ToUpper() && p.UID != program.UID && p.VersionNumber == program.VersionNumber);
                if (other != null)
                {
                    // The language is set from _cultureName before the resource is read, so the
                    // exception message is the text for that culture.
                    RENVATECApplication.Current.SetCurrentLanguage(_cultureName);
                    throw new SmartQualityException(RENVATECStrings.Properties.Resources.Dao_RoutineNameExist);
                }

                logger.LogExit(baseLogText);
                return true;
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        private void SetProgramFactoryRels(RENVATECProgram program)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                if (program == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null program.");
                    logger.LogExit(baseLogText);
                    return;
                }

                var objProgram = GetObjectByModelUID(program);
                if (objProgram == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null program obj.");
                    logger.LogExit(baseLogText);
                    return;
                }
                
                // Both lists are emptied first, and only the program's list is refilled below, one
                // relationship per factory found in the store.
                program.RENVATECFactoryProgramRels.Clear();
                _currentRENVATECFactory.RENVATECFactoryProgramRels.Clear();
                
                // Factories are read from the store object, not from the model; the current
                // factory instance is reused when its UID matches.
                IList<RENVATECFactory> factories = this.GetProgramFactories(objProgram);

                foreach (RENVATECFactory factory in factories)
                {
                    RENVATECFactoryProgramRel mfpRel = new RENVATECFactoryProgramRel(factory, program);
                    program.RENVATECFactoryProgramRels.Add(mfpRel);
                }

                logger.LogExit(baseLogText);
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        private void SetProgramFactoryRels(RENVATECProgram program, List<RENVATECFactory> newFactories)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                if ((program == null) || (newFactories == null))
                {
                    logger.LogInfo("[LOG INFO RETURN] Null program or new factories.");
                    logger.LogExit(baseLogText);
                    return;
                }

                // The store object is resolved through GetObjectByRENVATECModel, not the UID
                // lookup used by the parameterless overload.
                var objProgram = GetObjectByRENVATECModel(program);
                if (objProgram == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Unable to retrieve object by RENVATEC model.");
                    logger.LogExit(baseLogText);
                    return;
                }

                // This overload owns its container and commits it, whereas
                // UpdateProgramFactoryRels only stages into the container it is given.
                ContainerObjectDictionary spfContainer = new ContainerObjectDictionary(ref _spfSessionData);
                UpdateProgramFactoryRels(program, objProgram, newFactories, spfContainer);
                spfContainer.Commit();

                logger.LogExit(baseLogText);
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        private void UpdateProgramFactoryRels(RENVATECProgram program, IObject programObj, List<RENVATECFactory> newFactories, ContainerObjectDictionary spfContainer)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                // The current factories come from the model, so the difference below is computed
                // against the model's state, not re-read from the store.
                IList<RENVATECFactory> factories = program.RENVATECFactories;
                List<string> factoryUIDToAdd = new List<string>();
                // Factories are matched by UID. For example, with current F1 and F2 and new F2 and
                // F3, F1 is deleted, F3 is added and F2 is left untouched.
                foreach (var factory in newFactories)
                {
                    if (factories.FirstOrDefault(p => p.UID == factory.UID) == null)
                    {
                        factoryUIDToAdd.Add(factory.UID);
                    }
                }

                List<string> factoryUIDToDelete = new List<string>();
                foreach (var factory in factories)
                {
                    if (newFactories.FirstOrDefault(p => p.UID == factory.UID) == null)
                    {
                        factoryUIDToDelete.Add(factory.UID);
                    }
                }

                // Deletions are staged before additions. Each factory is the first end and the
                // program the second, matching the End1 objects GetProgramFactories reads back.
                foreach (var factoryUID in factoryUIDToDelete)
                {
                    DeleteRelationship(spfContainer,
                    "RENVATECFactoryPrograms",
                    GetObjectByModelUID(new RENVATECFactory(factoryUID)),
                    programObj,
                    "Terminated");
                }

                // Each added relationship is staged from a factory model built from its UID alone;
                // nothing is committed here.
                foreach(var factoryUID in factoryUIDToAdd)
                {
                    CreateRelationship(spfContainer,
                    "RENVATECFactoryPrograms",
                    GetObjectByModelUID(new RENVATECFactory(factoryUID)),
                    programObj);
                }

                logger.LogExit(baseLogText);
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }

        /// <summary>
        /// Returns the plants linked through RENVATECFactoryPrograms. Objects of any other class are
        /// skipped. A null result gives an empty list.
        /// </summary>
        private IList<RENVATECFactory> GetProgramFactories(IObject programObject)
        {
            Type currentType = MethodBase.GetCurrentMethod().ReflectedType;
            string baseLogText = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat,
            (currentType != null ? currentType.FullName : string.Empty),
            System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(baseLogText);

                IList<RENVATECFactory> factories = new List<RENVATECFactory>();
                // The factories are the End1 objects of RENVATECFactoryPrograms around the program
                // object, and a null result leads to the empty list.
                IObjectDictionary obs = GetEnd1Objects(programObject, "RENVATECFactoryPrograms", ExpandRelationSource.ldsUndefined);
                if (obs == null)
                {
                    logger.LogInfo("[LOG INFO RETURN] Null obj factories.");
                    logger.LogExit(baseLogText);
                    return factories;
                }

                IObjectEnumerator enu = obs.GetEnumerator();
                while (enu.MoveNext())
                {
                    IObject factoryObj = enu.Value;
                    // Null entries and objects of any class other than SPFPlant are skipped.
                    if ((factoryObj != null) && (factoryObj.ClassDefinitionUID == "SPFPlant"))
                    {
                        // The current factory instance is reused so that callers share it. Any
                        // other factory becomes a new instance on every call.
                        if (factoryObj.UID == this._currentRENVATECFactory.UID)
                        {
                            factories.Add(this._currentRENVATECFactory);
                        }
                        else
                        {
                            RENVATECFactory factory = new RENVATECFactory(factoryObj);
                            factories.Add(factory);
                        }
                    }
                }

                logger.LogExit(baseLogText);
                return factories;
            }
            catch (Exception Ex)
            {
                logger.LogExit(baseLogText);
                throw;
            }
        }
#endregion Private Methods
    }
}
