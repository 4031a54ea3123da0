/*
 * Wraps the SPF client for the DAO. It queries objects by interface and name, creates and deletes
 * objects and relationships, walks relationship ends, commits changes, and attaches files and
 * pictures to model objects. Most write helpers only queue objects or instructions in a caller's
 * ContainerObjectDictionary. A CommitChanges overload then sends them to the server's
 * WizardProcessor and picks the stored object of the model's class out of the reply. DeleteModel
 * with an IObject commits its own container at once, and DeleteRelationships acts on the
 * relationship dictionary directly. GetClassName and GetInterfaceName turn model types into schema
 * class and interface names.
 */
using RENVATEC.Data.Model;
using RENVATEC.Framework;
using SPF.Client.Administration;
using SPF.Client.Schema;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Definition;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        /// <summary>
        /// 根据接口到SPF查找对应的数据
        /// </summary>
        /// <param name="pstrInterfaceName"></param>
        /// <returns></returns>
        private List<SPF.Client.Schema.Interface.IObject> FindRENVATECObjectsByInterface(string pstrInterfaceName, string pstrName = "")
        {
            List<SPF.Client.Schema.Interface.IObject> objects = new List<SPF.Client.Schema.Interface.IObject>();
            // Without a session no query can be built, so an empty list is returned and callers on
            // this path need no null check.
            if (_spfSessionData == null)
            {
                return objects;
            }

            QueryRequest spfRequest = new QueryRequest(_spfSessionData, false);
            spfRequest.AddQueryInterface(pstrInterfaceName);
            // A null or empty name becomes the wildcard "*", so the query returns every object
            // exposing the interface. Otherwise the Name property must match the given value.
            if (string.IsNullOrEmpty(pstrName))
            {
                spfRequest.AddQueryProperty("Name", "*");
            }
            else
            {
                spfRequest.AddQueryProperty("Name", pstrName);
            }

            var spfResult = spfRequest.ExecuteQuery();
            if (spfRequest == null)
            {
                return objects;
            }

            // The dictionary is sorted by the CreationDate property of the IObject interface
            // before copying, so the list follows creation date rather than the dictionary's own
            // order.
            spfResult.IObjectDictionary.Sort("IObject", "CreationDate");
            var enumerator = spfResult.IObjectDictionary.GetEnumerator();
            while (enumerator.MoveNext())
            {
                objects.Add(enumerator.Value);
            }

            return objects;
        }

        /// <summary>
        /// The model's own Name is used for the new object. A null or empty Name falls through to
        /// the generated name in the overload below.
        /// </summary>
        private IObject CreateNewObject(ContainerObjectDictionary container, RENVATECModel renvatecModel)
        {
            return CreateNewObject(container, renvatecModel, renvatecModel.Name);
        }

        private IObject CreateNewObject(ContainerObjectDictionary container, RENVATECModel renvatecModel, string modelName)
        {
            // A null container or model creates nothing and returns null, so callers must check
            // the result.
            if (container == null || renvatecModel == null)
            {
                return null;
            }

            string className = GetClassName(renvatecModel);
            string now = GetNowDateTime();
            // A missing name is built from the schema class and a local time stamp in the pattern
            // yyyy-MM-dd-hhmmss. For example, a RENVATECFactory model gets a name starting with
            // "SPFPlant" followed by that stamp.
            if (string.IsNullOrEmpty(modelName))
            {
                modelName = className + now;
            }

            return container.CreateObject(className, modelName, "");
        }

        /// <summary>
        /// Resolves the model to its stored SPF object through _spfObjects and hands it to the
        /// IObject overload, which commits the delete right away. A null model, or one with no
        /// stored object, does nothing. Errors go to ThrowException.
        /// </summary>
        private void DeleteModel(RENVATECModel renvatecModel, string pstrDeleteTranslation = "Terminated")
        {
            try
            {
                if (renvatecModel == null)
                {
                    return;
                }

                var modelObj = GetObjectByModelUID(renvatecModel);
                if (modelObj == null)
                {
                    return;
                }

                DeleteModel(modelObj, pstrDeleteTranslation);
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Builds a fresh container on the session just for this delete and commits it immediately.
        /// The three-argument overload below only queues the instruction in the caller's container
        /// instead.
        /// </summary>
        private void DeleteModel(IObject objModel, string pstrDeleteTranslation = "Terminated")
        {
            try
            {
                if (objModel == null)
                {
                    return;
                }

                ContainerObjectDictionary objContainer = new ContainerObjectDictionary(ref _spfSessionData);
                objContainer.CreateDeleteInstruction(objModel.UID, pstrDeleteTranslation, objModel.ClassDefinitionUID);
                objContainer.Commit();
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Only queues a delete instruction in the caller's container. Nothing is sent until that
        /// container is committed, and a null container or object is ignored.
        /// </summary>
        private void DeleteModel(ContainerObjectDictionary objContainer, IObject objModel, string pstrDeleteTranslation = "Terminated")
        {
            if (objContainer == null || objModel == null)
            {
                return;
            }

            objContainer.CreateDeleteInstruction(objModel.UID, pstrDeleteTranslation, objModel.ClassDefinitionUID);
        }

        /// <summary>
        /// Returns null instead of throwing when any input is missing, so the caller must check the
        /// result before using the relationship.
        /// </summary>
        private IRel CreateRelationship(ContainerObjectDictionary container, string strRelDefUID, IObject objEnd1, IObject objEnd2)
        {
            if (container == null || objEnd1 == null || objEnd2 == null || string.IsNullOrEmpty(strRelDefUID))
            {
                return null;
            }
            return container.CreateRel(strRelDefUID, objEnd1, objEnd2);
        }

        private void DeleteRelationship(ContainerObjectDictionary container, string strRelDefUID, IObject objEnd1, IObject objEnd2, string strTerminate = "Terminated")
        {
            if (container == null || objEnd1 == null || objEnd2 == null || string.IsNullOrEmpty(strRelDefUID))
            {
                return;
            }

            try
            {
                // The existing relationship is looked up with ExpandRelationSource.Both, while
                // GetRelationship defaults to RelationOwner. A relationship that is not found is
                // ignored; only a found one gets a delete instruction in the container.
                IRel rel = GetRelationship(strRelDefUID, objEnd1, objEnd2, ExpandRelationSource.Both);
                if (rel != null)
                {
                    container.CreateDeleteInstruction(rel, strTerminate);
                }
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }
        }

        private void DeleteRelationships(IObject objRENVATECObject, string strRelDefUID, ExpandRelationDirection relDirection, string strTerminate = "Terminated")
        {
            if (objRENVATECObject == null || string.IsNullOrEmpty(strRelDefUID) || string.IsNullOrEmpty(strTerminate))
            {
                return;
            }

            // Unlike DeleteRelationship, this works directly on the object's relationship
            // dictionary and queues nothing in a container.
            IRelDictionary objRels = null;
            // Both is the End1 direction, so it removes the object's End1 relationships.
            if (relDirection == ExpandRelationDirection.End1)
            {
                // Only End1 and End2 are handled. Any other direction, including Both, leaves
                // objRels null, and the method removes nothing.
                objRels = objRENVATECObject.GetEnd1Relationships().GetRels(strRelDefUID);
            }
            else if (relDirection == ExpandRelationDirection.End2)
            {
                objRels = objRENVATECObject.GetEnd2Relationships().GetRels(strRelDefUID);
            }

            if (objRels != null && objRels.Count > 0)
            {
                // Terminate is used only when strTerminate equals "Terminated" ignoring case, so
                // "terminated" also terminates. Any other non-empty value deletes the
                // relationships instead.
                if (string.Equals(strTerminate, "Terminated", StringComparison.CurrentCultureIgnoreCase) == true)
                {
                    objRels.Terminate();
                }
                else
                {
                    objRels.Delete();
                }
            }
        }

        /// <summary>
        /// The file is matched by its SPFLocalFileName. The file object is End1 and the model is
        /// End2 of SPFFileComposition, the same orientation UploadFile creates. The delete is only
        /// queued in spfContainer.
        /// </summary>
        private void DeleteFileRelationship(ContainerObjectDictionary spfContainer, IObject modelObj, string fileName)
        {
            var spfFileObject = GetAttachedFileObject(modelObj, fileName);
            if (spfFileObject != null)
            {
                DeleteRelationship(spfContainer, "SPFFileComposition", spfFileObject.IObject, modelObj);
            }
        }

        /// <summary>
        /// Works like the name-based overload, but picks the first attached file whose role matches
        /// fileType, or the object itself when it is an RENVATECFile.
        /// </summary>
        private void DeleteFileRelationship(ContainerObjectDictionary spfContainer, IObject modelObj, RENVATECFileType fileType)
        {
            var spfFileObject = GetAttachedFileObject(modelObj, fileType);
            if (spfFileObject != null)
            {
                DeleteRelationship(spfContainer, "SPFFileComposition", spfFileObject.IObject, modelObj);
            }
        }

        /// <summary>
        /// Scans objEnd1's End1 relationships of the given definition and returns the first whose
        /// UID2 equals objEnd2's UID, or null if none does. Neither end is null-checked here, so
        /// both must be supplied.
        /// </summary>
        private IRel GetRelationship(string strRelDefUID, IObject objEnd1, IObject objEnd2, ExpandRelationSource ptypeSource = ExpandRelationSource.RelationOwner)
        {
            IRelDictionary dictRels = objEnd1.GetEnd1Relationships().GetRels(strRelDefUID, ptypeSource);
            if (dictRels == null)
            {
                return null;
            }

            var enumRel = dictRels.GetEnumerator();
            while (enumRel.MoveNext())
            {
                // Each entry is cast to IRel through its interface collection, and entries without
                // that interface are skipped.
                var rel = enumRel.Value.Interfaces["IRel"] as IRel;
                if (rel != null && rel.UID2 == objEnd2.UID)
                {
                    return rel;
                }
            }

            return null;
        }

        private List<IObject> GetRelationshipEnd2s(string strRelDefUID, IObject objEnd1, string objEnd2ClassDefinitionUID, ExpandRelationSource pExpandSource = ExpandRelationSource.RelationOwner)
        {
            // Bad input, or a missing relationship dictionary, returns null. Existing
            // relationships with no End2 of the requested class return an empty list, so callers
            // must handle both results.
            if (objEnd1 == null || string.IsNullOrEmpty(strRelDefUID) || string.IsNullOrEmpty(objEnd2ClassDefinitionUID))
            {
                return null;
            }

            List<IObject> results = new List<IObject>();
            IRelDictionary dictRels = objEnd1.GetEnd1Relationships().GetRels(strRelDefUID, pExpandSource);
            if (dictRels == null)
            {
                return null;
            }

            var enumRel = dictRels.GetEnumerator();
            while (enumRel.MoveNext())
            {
                var rel = enumRel.Value.Interfaces["IRel"] as IRel;
                if (rel != null)
                {
                    IObject end2 = rel.GetEnd2();
                    // Only an exact ClassDefinitionUID match is collected.
                    if (end2.ClassDefinitionUID == objEnd2ClassDefinitionUID)
                    {
                        results.Add(end2);
                    }
                }
            }

            return results;
        }

        /// <summary>
        /// Mirror of GetRelationshipEnd2s: it walks objEnd2's End2 relationships and collects End1
        /// objects of the given class, with the same null versus empty-list results.
        /// </summary>
        private List<IObject> GetRelationshipEnd1s(string strRelDefUID, IObject objEnd2, string objEnd1ClassDefinitionUID, ExpandRelationSource pExpandSource = ExpandRelationSource.RelationOwner)
        {
            if (objEnd2 == null || string.IsNullOrEmpty(strRelDefUID) || string.IsNullOrEmpty(objEnd1ClassDefinitionUID))
            {
                return null;
            }

            List<IObject> results = new List<IObject>();
            IRelDictionary dictRels = objEnd2.GetEnd2Relationships().GetRels(strRelDefUID, pExpandSource);
            if (dictRels == null)
            {
                return null;
            }

            var enumRel = dictRels.GetEnumerator();
            while (enumRel.MoveNext())
            {
                var rel = enumRel.Value.Interfaces["IRel"] as IRel;
                if (rel != null)
                {
                    IObject end1 = rel.GetEnd1();
                    if (end1.ClassDefinitionUID == objEnd1ClassDefinitionUID)
                    {
                        results.Add(end1);
                    }
                }
            }

            return results;
        }

        private IObject GetRelationshipEnd1(string strRelDefUID, IObject objEnd2, string objEnd1ClassDefinitionUID, ExpandRelationSource pExpandSource = ExpandRelationSource.RelationOwner)
        {
            var relEnd1s = GetRelationshipEnd1s(strRelDefUID, objEnd2, objEnd1ClassDefinitionUID, pExpandSource);
            if (relEnd1s == null || relEnd1s.Count == 0)
            {
                return null;
            }

            // Takes the first match in the dictionary's enumeration order, so with several
            // matching End1 objects the rest are ignored.
            return relEnd1s.FirstOrDefault();
        }

        /// <summary>
        /// 提交添加任务
        /// </summary>
        private IObject CommitChanges(ContainerObjectDictionary pobjContainer, string pstrModelClassName)
        {
            // The commit type defaults to "Create", so the stored object is read from the reply's
            // CreatedItems.
            return CommitChanges(pobjContainer, pstrModelClassName, "Create");
        }

        private IObject CommitChanges(ContainerObjectDictionary pobjContainer, string pstrModelClassName, string pstrCommitType)
        {
            // Sends the container's lightweight node to the server-side WizardProcessor. A
            // reported failure is rethrown as the server's exception; otherwise the ServerRequest
            // overload picks the stored object out of the reply.
            ServerRequest serverReq = new ServerRequest(_spfSessionData, "WizardProcessor");
            serverReq.AddQueryElement(pobjContainer.GetNode(NodeOutputTypes.LightWeight));

            serverReq.Execute();
            if (serverReq.HasFailures() == true)
            {
                throw (serverReq.GetFailureException());
            }
            else
            {
                return CommitChanges(serverReq, pstrModelClassName, pstrCommitType);
            }
        }

        private IObject CommitChanges(IObjectDictionary newObjects, string savedModelClassName, string pstrCommitType)
        {
            // A null or empty dictionary returns null without contacting the server.
            if (newObjects == null || newObjects.Count == 0)
            {
                return null;
            }

            ServerRequest serverReq = new ServerRequest(_spfSessionData, "WizardProcessor");
            serverReq.AddQueryElement(newObjects.GetNode(NodeOutputTypes.LightWeight));
            serverReq.Execute();
            if (serverReq.HasFailures() == true)
            {
                throw (serverReq.GetFailureException());
            }
            else
            {
                return CommitChanges(serverReq, savedModelClassName, pstrCommitType);
            }
        }

        private IObject CommitChanges(IObjectDictionary newObjects, string savedModelClassName)
        {
            return CommitChanges(newObjects, savedModelClassName, "Create");
        }

        /// <summary>
        /// Only the exact text "Update" reads /Reply/Success/UpdatedItems. Every other commit type,
        /// including "Create", reads CreatedItems.
        /// </summary>
        private IObject CommitChanges(ServerRequest pobjServerReq, string pstrModelClassName, string pstrCommitType)
        {
            if (pstrCommitType == "Update")
            {
                if (pobjServerReq.Response.SelectSingleNode("/Reply/Success/UpdatedItems") != null)
                {
                    IObjectDictionary storedObjects = _spfSessionData.InstantiateObjects(pobjServerReq.Response.SelectNodes("/Reply/Success/UpdatedItems/*"));
                    var enumerator = storedObjects.GetEnumerator();
                    while (enumerator.MoveNext())
                    {
                        var storedObject = enumerator.Value;
                        // Returns the first reply item whose ClassDefinitionUID equals the
                        // requested class. For example, a commit that stored an SPFPlant together
                        // with its relationships returns the plant when pstrModelClassName is
                        // "SPFPlant". The result is null if the section is absent or no item has
                        // that class.
                        if (enumerator.Value.ClassDefinitionUID == pstrModelClassName)
                        {
                            return enumerator.Value;
                        }
                    }
                }
            }
            else
            {
                if (pobjServerReq.Response.SelectSingleNode("/Reply/Success/CreatedItems") != null)
                {
                    IObjectDictionary storedObjects = _spfSessionData.InstantiateObjects(pobjServerReq.Response.SelectNodes("/Reply/Success/CreatedItems/*"));
                    var enumerator = storedObjects.GetEnumerator();
                    while (enumerator.MoveNext())
                    {
                        var storedObject = enumerator.Value;
                        if (enumerator.Value.ClassDefinitionUID == pstrModelClassName)
                        {
                            return enumerator.Value;
                        }
                    }
                }
            }

            return null;
        }

        private IObject GetObjectByRENVATECModel(RENVATECModel renvatecModel)
        {
            // Null-guarding wrapper around GetObjectByModelUID with isUpdate left false.
            if (renvatecModel == null)
            {
                return null;
            }

            return GetObjectByModelUID(renvatecModel);
        }

        private IObject GetObjectByModelUID(RENVATECModel renvatecModel, bool isUpdate = false)
        {
            return _spfObjects.GetRENVATECObjectByModelUID(renvatecModel, isUpdate);
        }

        private IObject GetObjectByModelName(string name, RENVATECModel renvatecModel)
        {
            if (string.IsNullOrEmpty(name) || renvatecModel == null)
            {
                return null;
            }

            // The name lookup also needs the interface name derived from the model's runtime type.
            // For example, a RENVATECMachine model searches IMMSMachine.
            string interfaceName = GetInterfaceName(renvatecModel);
            return _spfObjects.GetRENVATECObjectByModelName(renvatecModel, name, interfaceName);
        }

        private string GetNowDateTime()
        {
            // Local-time stamp appended to generated object names in CreateNewObject.
            return DateTime.Now.ToString("yyyy-MM-dd-hhmmss");
        }

        private string GetClassName(object obj)
        {
            // Maps model runtime type names to SPF schema class names. Factory, user, host and the
            // two scheduler task types map to SPF classes. Every other type name, such as
            // RENVATECMachine, is used as the class name unchanged. obj must not be null.
            string className = obj.GetType().Name;
            if (string.Equals("RENVATECFactory", className))
            {
                className = "SPFPlant";
            }
            else if (string.Equals("RENVATECUser", className))
            {
                className = "SPFLoginUser";
            }
            else if (string.Equals("RENVATECPartProgramSchedulerTask", className)
                || string.Equals("RENVATECMachineCalibrationTask", className))
            {
                className = "SPFSchedulerTask";
            }
            else if (string.Equals("RENVATECHost", className))
            {
                className = "SPFHost";
            }

            return className;
        }

        private string GetInterfaceName(object obj)
        {
            string className = GetClassName(obj);
            // Plants keep their own model interface, e.g. RENVATECFactory gives "IMMSFactory" rather
            // than "ISPFPlant"; every other type gets "I" plus its schema class name, where a
            // RENVATEC class's interface has the MMS name (RENVATECMachine gives "IMMSMachine").
            if (string.Equals("SPFPlant", className))
            {
                className = obj.GetType().Name;
            }
            if (className.StartsWith("RENVATEC"))
            {
                className = "MMS" + className.Substring("RENVATEC".Length);
            }

            return "I" + className;
        }

        private Exception GetInnerException(Exception exception)
        {
            // Follows InnerException recursively and returns the innermost exception, or the
            // exception itself when it has none. exception must not be null.
            if (exception.InnerException != null)
            {
                return GetInnerException(exception.InnerException);
            }

            return exception;
        }

        private ISPFFile GetAttachedFileObject(IObject objRENVATECObj, string fileName)
        {
            try
            {
                // Any exception is swallowed and null is returned, so a failed lookup looks the
                // same as a missing file.
                var objFilesContainter = GetAttachedFileObjects(objRENVATECObj, ExpandRelationSource.Both);
                if (objFilesContainter == null)
                {
                    return null;
                }

                var enumerator = objFilesContainter.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    var spfFile = enumerator.Value.Interfaces["ISPFFile"] as ISPFFile;
                    // string.Equals here is ordinal and case-sensitive, and the first match in the
                    // sorted attachment order wins.
                    if (spfFile != null && string.Equals(spfFile.Properties["SPFLocalFileName"].DisplayValue, fileName))
                    {
                        return spfFile;
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }

            return null;
        }

        private IList<ISPFFile> GetAttachedFileObjects(IObject objRENVATECObj, RENVATECFileType fileType)
        {
            try
            {
                // Returns null both on error and when the object has no ISPFFileComposition
                // interface, but an empty list when files exist and none match. Files with an
                // empty role are not matched even for RENVATECFileType.None, unlike the
                // single-file overload below.
                IList<ISPFFile> results = new List<ISPFFile>();
                var objFilesContainter = GetAttachedFileObjects(objRENVATECObj, ExpandRelationSource.Both);
                if (objFilesContainter == null)
                {
                    return null;
                }

                var enumerator = objFilesContainter.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    var spfFile = enumerator.Value.Interfaces["ISPFFile"] as ISPFFile;
                    if (spfFile != null && string.Equals(enumerator.Value.Interfaces["IMMSFile"].Properties["RENVATECFileFileRole"].DisplayValue, fileType.ToString()))
                    {
                        results.Add(spfFile);
                    }
                }

                return results;
            }
            catch (Exception)
            {
                return null;
            }
        }

        private ISPFFile GetAttachedFileObject(IObject objRENVATECObj, RENVATECFileType fileType)
        {
            try
            {
                // An object that is itself an RENVATECFile is returned directly instead of searching
                // its attachments.
                if (objRENVATECObj.IObject.ClassDefinitionUID == "RENVATECFile" && objRENVATECObj.IObject.Interfaces.Contains("ISPFFile"))
                {
                    return objRENVATECObj.IObject.Interfaces["ISPFFile"] as ISPFFile;
                }

                var objFilesContainter = GetAttachedFileObjects(objRENVATECObj, ExpandRelationSource.Both);
                if (objFilesContainter == null)
                {
                    return null;
                }

                var enumerator = objFilesContainter.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    var spfFile = enumerator.Value.Interfaces["ISPFFile"] as ISPFFile;
                    if (spfFile != null)
                    {
                        string fileRole = enumerator.Value.Interfaces["IMMSFile"].Properties["RENVATECFileFileRole"].DisplayValue;
                        // RENVATECFileType.None also matches a file with an empty role, because
                        // UploadFile sets no role for None. Any other type must equal the role
                        // text exactly as the enum name.
                        if (string.Equals(fileRole, fileType.ToString()) || (fileType == RENVATECFileType.None && string.IsNullOrEmpty(fileRole)))
                        {
                            return spfFile;
                        }
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }

            return null;
        }

        private List<IObject> GetAttachedFileObjects(IObject objRENVATECObj, RENVATECFileType fileType, ExpandRelationSource ptSource = ExpandRelationSource.RelationOwner)
        {
            try
            {
                // Unlike the other file lookups, errors here go to ThrowException instead of
                // returning null, and the search source comes from the caller (default
                // RelationOwner) rather than Both.
                var objFilesContainter = GetAttachedFileObjects(objRENVATECObj, ptSource);
                if (objFilesContainter == null)
                {
                    return null;
                }
                List<IObject> results = new List<IObject>();
                var enumerator = objFilesContainter.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    var spfFileNode = enumerator.Value;
                    var spfFile = spfFileNode.Interfaces["ISPFFile"];
                    // The interface entry is tested with "is", so non-file entries are skipped,
                    // but the whole IObject node is what gets collected.
                    if (spfFile is ISPFFile)
                    {
                        string fileRole = spfFileNode.Interfaces["IMMSFile"].Properties["RENVATECFileFileRole"].DisplayValue;
                        if (string.Equals(fileRole, fileType.ToString()) || (fileType == RENVATECFileType.None && string.IsNullOrEmpty(fileRole)))
                        {
                            results.Add(spfFileNode);
                        }
                    }
                }

                return results;
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }

            return null;
        }

        private IObjectDictionary GetAttachedFileObjects(IObject objRENVATECObj, ExpandRelationSource ptSource)
        {
            IObjectDictionary objFilesContainter = null;
            // Only objects carrying ISPFFileComposition are searched; for others null is returned,
            // which the callers here treat as no files. Files are the End1 side of
            // SPFFileComposition and the model is End2. The result is sorted before callers take
            // the first match.
            if (objRENVATECObj.Interfaces.Contains("ISPFFileComposition"))
            {
                objFilesContainter = objRENVATECObj.GetEnd2Relationships().GetRels("SPFFileComposition", ptSource).GetEnd1s();
                objFilesContainter.Sort();
            }

            return objFilesContainter;
        }

        private IObject GetEnd2Object(IObject objEnd1, string strRelDefUID, string end2ClassDefinitionUID, ExpandRelationSource ptSource = ExpandRelationSource.RelationOwner)
        {
            if (objEnd1 == null || string.IsNullOrEmpty(strRelDefUID) || string.IsNullOrEmpty(end2ClassDefinitionUID))
            {
                return null;
            }

            IRelDictionary dictRels = objEnd1.GetEnd1Relationships().GetRels(strRelDefUID, ptSource);
            if (dictRels == null)
            {
                return null;
            }

            // end2ClassDefinitionUID is only checked for emptiness. The first End2 of any class is
            // returned, unlike GetRelationshipEnd2s, which filters by class.
            IObjectDictionary dictOdjects = dictRels.GetEnd2s();
            if (dictOdjects.Count > 0)
            {
                return dictOdjects[0];
            }

            return null;
        }

        private IObject GetEnd1Object(IObject objEnd2, string strRelDefUID, string end1ClassDefinitionUID, ExpandRelationSource ptSource = ExpandRelationSource.RelationOwner)
        {
            if (objEnd2 == null || string.IsNullOrEmpty(strRelDefUID) || string.IsNullOrEmpty(end1ClassDefinitionUID))
            {
                return null;
            }

            IRelDictionary dictRels = objEnd2.GetEnd2Relationships().GetRels(strRelDefUID, ptSource);
            if (dictRels == null)
            {
                return null;
            }

            // As in GetEnd2Object, end1ClassDefinitionUID is not used to filter, so the first End1
            // is returned whatever its class.
            IObjectDictionary dictOdjects = dictRels.GetEnd1s();
            if (dictOdjects.Count > 0)
            {
                return dictOdjects[0];
            }

            return null;
        }

        private IObjectDictionary GetEnd2Objects(IObject objEnd1, string strRelDefUID, ExpandRelationSource ptSource = ExpandRelationSource.RelationOwner)
        {
            if (objEnd1 == null || string.IsNullOrEmpty(strRelDefUID))
            {
                return null;
            }

            IRelDictionary dictRels = objEnd1.GetEnd1Relationships().GetRels(strRelDefUID, ptSource);
            if (dictRels == null)
            {
                return null;
            }

            // Returns the End2 dictionary as it is, possibly empty. Null comes back only for bad
            // input or a missing relationship dictionary.
            return dictRels.GetEnd2s();
        }

        private IObjectDictionary GetEnd1Objects(IObject objEnd2, string strRelDefUID, ExpandRelationSource ptSource = ExpandRelationSource.RelationOwner)
        {
            if (objEnd2 == null || string.IsNullOrEmpty(strRelDefUID))
            {
                return null;
            }

            IRelDictionary dictRels = objEnd2.GetEnd2Relationships().GetRels(strRelDefUID, ptSource);
            if (dictRels == null)
            {
                return null;
            }

            // Same contract as GetEnd2Objects, reading objEnd2's End2 relationships and returning
            // their End1 objects.
            return dictRels.GetEnd1s();
        }

        private string UploadPictureFile(string filePath, string fileName, string fileNameInDB = null)
        {
            string tempFileName = null;
            try
            {
                if (string.IsNullOrEmpty(filePath) || string.IsNullOrEmpty(fileName))
                {
                    // Nothing to upload leaves the stored name unchanged, so callers can pass the
                    // current fileNameInDB and always store the return value.
                    return fileNameInDB;
                }

                // 文件路径解析
                FileInfo fileInfo = new FileInfo(Path.Combine(filePath, fileName));
                if (!File.Exists(fileInfo.FullName))
                {
                    return fileNameInDB;
                }

                // The vault name is a new GUID plus the lowercased extension, so "photo.JPG" is
                // stored under a name of the form "<guid>.jpg". The local file is first
                // overwritten in place by ResizeImage with a 350-pixel-wide thumbnail.
                tempFileName = Guid.NewGuid().ToString() + fileInfo.Extension.Trim().ToLower();
                // 文件压缩
                ResizeImage(fileInfo.FullName, 350);
                // 文件上传
                SPFFilesProcessor.Obj.UploadFileToSPFVault(_strFileServerHost, _strFileSiteName, fileInfo, tempFileName, fileNameInDB);
                // 返回图片数据库保存名称
            }
            catch (Exception ex)
            {
                ThrowException(ex);
            }

            return tempFileName;
        }

        private static void ResizeImage(string i_Filename, int imageWidth)
        {
            // The whole file is read into memory before decoding, so the source file is not held
            // open by the decoded image and can be overwritten by the Save below. The picture is
            // copied while its stream is still open, since a decoded image reads from its stream.
            byte[] data = File.ReadAllBytes(i_Filename);
            Image image;
            using (var mem = new MemoryStream())
            {
                mem.Write(data, 0, data.Length);
                using (Image decoded = Image.FromStream(mem)) image = new Bitmap(decoded);
            }
            // Height keeps the aspect ratio using integer division. For example, a 1400x1050 image
            // at width 350 gives 350*1050/1400 = 262, with 262.5 truncated. Images narrower than
            // the target are scaled up, and the abort callback never aborts.
            var thumb = image.GetThumbnailImage(imageWidth, imageWidth * image.Size.Height / image.Size.Width, () => false, IntPtr.Zero);
            thumb.Save(i_Filename);
        }

        private void UploadFile(ContainerObjectDictionary spfContainer, IObject modelObj, string fileFullName, RENVATECFileType fileType, IObject objVault = null, string downloadPath = "")
        {
            // A null, empty or nonexistent path is ignored silently, and nothing is queued.
            if (string.IsNullOrEmpty(fileFullName) || !File.Exists(fileFullName))
            {
                return;
            }

            // Queues a new RENVATECFile and its SPFFileFileType relationship, then
            // SPFFileComposition to modelObj and SPFFileVault to the vault. The file content goes
            // through UploadToLocalFileService, and nothing is committed here.
            FileCreationResult fileResult = CreateFileObject("RENVATECFile", new FileInfo(fileFullName), downloadPath);
            if (fileType != RENVATECFileType.None)
            {
                // The role is stored only for a real type, and None leaves RENVATECFileFileRole
                // empty, which the None lookups above rely on. The stored text comes from
                // RENVATECDataHelper.RENVATECFileRole, not from the enum name.
                fileResult.File.Interfaces["IMMSFile"].Properties["RENVATECFileFileRole"].SetValue(RENVATECDataHelper.RENVATECFileRole[fileType]);
            }

            spfContainer.Add(fileResult.File);
            spfContainer.Add(fileResult.RelFileFileType.IObject);

            if (objVault == null)
            {
                // The file object is added to the container before this request, so the node sent
                // for the vault lookup already contains the new file.
                objVault = CreateVaultObject(spfContainer);
            }

            var fileObject = fileResult.File.Interfaces["ISPFFile"] as ISPFFile;
            if (fileObject != null)
            {
                fileObject.UploadToLocalFileService(objVault);
            }

            // The file is End1 and the model End2, the orientation GetAttachedFileObjects reads
            // back through the model's End2 relationships.
            var relFileComposition = Utilities.CreateRel(_spfSessionData, "SPFFileComposition", fileObject.IObject, modelObj);
            if (relFileComposition != null)
            {
                spfContainer.Add(relFileComposition.IObject);
            }

            var relFileVault = Utilities.CreateRel(_spfSessionData, "SPFFileVault", fileObject.IObject, objVault);
            if (relFileVault != null)
            {
                spfContainer.Add(relFileVault.IObject);
            }
        }

        private IObject CreateVaultObject(ContainerObjectDictionary spfContainer)
        {
            // Sends the whole container node to GetVaultForNewFile and returns the first object
            // instantiated from the reply's Container node as the vault.
            ServerRequest serverReq = new ServerRequest(_spfSessionData, "GetVaultForNewFile");
            serverReq.AddQueryElement(spfContainer.GetNode());
            serverReq.Execute();
            var node = serverReq.Response.SelectSingleNode("/Reply/Container");
            return _spfSessionData.InstantiateContainer(node)[0];
        }

        private FileCreationResult CreateFileObject(string fileClassName, FileInfo fileInfo, string downloadPath = "")
        {
            // The extension is normalized to match the file-type lookup. For example, ".pdf"
            // becomes "PDF", and the edit and view flags below are copied from the matched type.
            string fileExt = fileInfo.Extension.Replace(".", "").Trim().ToUpper();
            ISPFFileType fileType = _spfObjects.FileTypes.GetFileTypeForFileExtension(fileExt);
            IObject objFile = _spfSessionData.ClientSchema[fileClassName].Instantiate(true);
            // A new GUID makes each object name unique, while SPFLocalFileName below keeps the
            // original file name for lookups by name.
            objFile.Name = "RENVATECFile" + Guid.NewGuid().ToString();
            objFile.Description = "Type is " + fileExt;

            var file = objFile.Interfaces["ISPFFile"] as ISPFFile;
            file.SetFileInfo(fileInfo);
            // A non-empty downloadPath replaces the file's own directory as SPFLocalDirectory.
            if (string.IsNullOrEmpty(downloadPath))
            {
                file.SPFLocalDirectory = fileInfo.Directory.FullName;
            }
            else
            {
                file.SPFLocalDirectory = downloadPath;
            }
            file.SPFLocalFileName = fileInfo.Name;
            file.SPFLocalHostName = Environment.MachineName;
            objFile.Interfaces["ISPFBusinessFile"].Properties["SPFEditInd"].SetValue(fileType.SPFFileEditable);
            objFile.Interfaces["ISPFBusinessFile"].Properties["SPFViewInd"].SetValue(fileType.SPFFileViewable);

            // The SPFFileFileType relationship is only returned in the result; UploadFile is what
            // adds it to the container.
            IRel relFileType = Utilities.CreateRel(_spfSessionData, "SPFFileFileType", objFile, fileType.IObject);
            return new FileCreationResult(objFile, fileType, relFileType);
        }
    }
}
