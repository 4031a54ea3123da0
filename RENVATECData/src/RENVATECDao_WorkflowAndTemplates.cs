/*
 * Reads workflow receipt reasons and step recipients from the SPF session into model lists. It
 * also holds the shared helpers that the partial class uses to find objects, read relationship
 * ends, and create, replace or delete relationships. The public readers query the session by
 * interface, expand relations on the whole result set, then map each object, resolving related
 * UIDs through getEnd1UID and getEnd2UID. createRelationship, deleteRelationship and
 * updateRelationship add what they build to a caller-supplied ContainerObjectDictionary and return
 * nothing, so the caller decides what happens to that container afterwards. Methods that log entry
 * and exit also log exit before rethrowing any exception.
 */
using RENVATEC.Unity;
using RENVATECStrings;
using NLog;
using NLog.Fluent;
using NLog.Targets;
using SPF.Client.Schema;
using SPF.Client.Schema.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace RENVATEC.Data
{
    public partial class RENVATECDao
    {
        /// <summary>
        /// Returns one model per object exposing ISPFReasonForReceipt, copying Name, Description
        /// and UID as display strings; with no session the list comes back empty, never null.
        /// </summary>
        public List<Models.WorkflowReceiptReason> GetWorkflowReceiptReasons()
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            // Builds the label passed to LogEnter and LogExit from the declaring type's full name
            // and this method's name, using the shared format resource; a null ReflectedType
            // yields an empty type part.
            string nameOfClassAndMethod = String.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, type != null ? type.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            logger.LogEnter(nameOfClassAndMethod);

            var retVal = new List<Models.WorkflowReceiptReason>();
            try
            {
                if (_spfSessionData != null)
                {
                    // The "*" name pattern asks for objects of this interface whatever their name.
                    var reasonForReceipts = _spfSessionData.GetObjectsByName("*", "ISPFReasonForReceipt");
                    foreach (IObject entry in reasonForReceipts)
                    {
                        Models.WorkflowReceiptReason newReasonForReceipt = new Models.WorkflowReceiptReason();
                        newReasonForReceipt.Name = entry.Properties["Name"].ToDisplayString();
                        newReasonForReceipt.Description = entry.Properties["Description"].ToDisplayString();
                        newReasonForReceipt.UID = entry.Properties["UID"].ToDisplayString();
                        retVal.Add(newReasonForReceipt);
                    }
                }
            }
            catch (Exception)
            {
                // Exit is logged here too, so a failing query or mapping still pairs with the
                // LogEnter above; the bare throw keeps the original stack trace.
                logger.LogExit(nameOfClassAndMethod);
                throw;
            }
            logger.LogExit(nameOfClassAndMethod);
            return retVal;
        }

        /// <summary>
        /// Returns one model per ISPFWorkflowStepRecipient object, with its step UID,
        /// receipt-reason UID, response flag, and a name and UID taken from a linked user or role
        /// when one exists.
        /// </summary>
        public List<Models.WorkflowRecipient> GetWorkflowRecipients()
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string nameOfClassAndMethod = String.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, type != null ? type.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            logger.LogEnter(nameOfClassAndMethod);

            var retVal = new List<Models.WorkflowRecipient>();
            try
            {
                if (_spfSessionData != null)
                {
                    var recipients = _spfSessionData.GetObjectsByName("*", "ISPFWorkflowStepRecipient");
                    // Both relations are expanded on the whole collection before the loop; the
                    // sign matches the side read below: "-" for the step, which is end 1, and "+"
                    // for the reason, which is end 2.
                    recipients.ExpandRelation("-SPFWorkflowStepStepRecipient", string.Empty);
                    recipients.ExpandRelation("+SPFRecipientRFR", string.Empty);
                    foreach (IObject entry in recipients)
                    {
                        Models.WorkflowRecipient newRecipient = new Models.WorkflowRecipient();
                        newRecipient.Name = entry.Properties["Name"].ToDisplayString();
                        newRecipient.UID = entry.Properties["UID"].ToDisplayString();
                        // The recipient is end 2 of SPFWorkflowStepStepRecipient, so the step is
                        // read as the end-1 object; an unlinked recipient gets an empty string.
                        newRecipient.TemplateStepUID = getEnd1UID(entry, "SPFWorkflowStepStepRecipient");
                        newRecipient.ReasonForReceiptUID = getEnd2UID(entry, "SPFRecipientRFR");
                        // The flag is read only when both the interface and the property are
                        // present; otherwise it is set to false.
                        if (entry.Interfaces.Contains("ISPFWorkflowStepRecipient") && entry.Interfaces["ISPFWorkflowStepRecipient"].Properties.Contains("SPFWFSRActionInBox"))
                        {
                            newRecipient.IsResponseRequired = entry.Interfaces["ISPFWorkflowStepRecipient"].Properties["SPFWFSRActionInBox"].ToBoolean();
                        }
                        else
                        {
                            newRecipient.IsResponseRequired = false;
                        }
                        // Name starts as the recipient's own Name; a linked user overrides it, and
                        // a linked role overrides it only when no user is linked. SpfUserUID holds
                        // the user's UID or the role's UID, and stays unset when neither exists. A
                        // recipient linked to both a user and a role takes the user's name and
                        // UID.
                        bool nameFound = false;
                        var user = GetEnd2ObjRel(entry, "SPFRecipientUser");
                        if (user != null)
                        {
                            newRecipient.Name = user.IObject.Name;
                            newRecipient.SpfUserUID = user.IObject.UID;
                            nameFound = true;
                        }
                        if (!nameFound)
                        {
                            var role = GetEnd2ObjRel(entry, "SPFRecipientRole");
                            if (role != null)
                            {
                                newRecipient.Name = role.IObject.Name;
                                newRecipient.SpfUserUID = role.IObject.UID;
                            }
                        }
                        retVal.Add(newRecipient);
                    }
                }
            }
            catch (Exception)
            {
                logger.LogExit(nameOfClassAndMethod);
                throw;
            }
            logger.LogExit(nameOfClassAndMethod);
            return retVal;
        }

        #region "Helpers"
        /// <summary>
        /// Creates an object of the given class definition through Utilities.CreateObject; an empty
        /// or null classDef, or a null result, becomes an exception.
        /// </summary>
        internal IObject CreateObject(string classDef, string i_Name, string i_Description = "")
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string nameOfClassAndMethod = String.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, type != null ? type.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(nameOfClassAndMethod);
                if(String.IsNullOrEmpty(classDef))
                {
                     throw new Exception("Invalid ClassDefinition");
                }
                var newObject = Utilities.CreateObject(_spfSessionData, classDef, i_Name, i_Description);
                if (newObject == null)
                {   
                    throw new Exception("Unable to create Object of ClassDefinition: " + classDef);
                }
                logger.LogExit(nameOfClassAndMethod);
                return newObject;
            }
            catch (Exception)
            {
                logger.LogExit(nameOfClassAndMethod);
                throw;
            }
        }

        /// <summary>
        /// Resolves a UID to an object by trying the master collection first and then a session
        /// query. It throws when both come back empty, so it never returns null.
        /// </summary>
        internal IObject GetObjectByUID(string uid)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string nameOfClassAndMethod = String.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, type != null ? type.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(nameOfClassAndMethod);
                IObject spfObject = null;
                // A failure in the master-collection lookup is logged and treated as not found, so
                // the session query below still runs.
                try
                {
                    spfObject = _spfSessionData.MasterCollection.GetByUID(uid);
                }
                catch (Exception ex)
                {
                    logger.LogError("[LOG Error] MasterCollection.GetByUID " + ex.Message);
                }
                // An object found with Invalid status is invalidated and fetched again from the
                // session. If that fetch returns nothing, the object found first is kept.
                if (spfObject != null && spfObject.Status == ObjectStatus.Invalid)
                {
                    spfObject.InValidate();
                    IObjectDictionary spfObjectDict = _spfSessionData.GetObjectsByUID(uid);
                    if (spfObjectDict.Count > 0)
                    {
                        spfObject = spfObjectDict[0];
                    }
                }
                // Reached when the master collection had nothing; the first match from the session
                // is taken.
                if (spfObject == null)
                {
                    //     try the session
                    IObjectDictionary spfObjectDict = _spfSessionData.GetObjectsByUID(uid);
                    if (spfObjectDict.Count > 0)
                    {
                        spfObject = spfObjectDict[0];
                    }
                }
                if (spfObject == null)
                {
                    // still haven't found it, throw an exception
                    throw new Exception("Unable to find Object with UID: " + uid);
                }
                logger.LogExit(nameOfClassAndMethod);
                return spfObject;
            }
            catch (Exception)
            {
                logger.LogExit(nameOfClassAndMethod);
                throw;
            }
        }

        /// <summary>
        /// Reads relationships of this definition where objectData is end 2, and returns the UID of
        /// the end-1 object, or an empty string when there is none.
        /// </summary>
        private string getEnd1UID(IObject objectData, string definition)
        {
            var retVal = string.Empty;
            var allRels = objectData.GetEnd2Relationships().GetRels(definition, ExpandRelationSource.Definition);
            // Each pass overwrites retVal, so with several matches the last one enumerated wins:
            // end-1 objects A then B give B's UID.
            foreach (IObject entry in allRels.GetEnd1s())
            {
                retVal = entry.Properties["UID"].ToDisplayString();
            }
            return retVal;
        }

        /// <summary>
        /// Mirror of getEnd1UID: objectData is end 1, and the UID returned is the end-2 object's,
        /// with the last match winning and an empty string when there is none.
        /// </summary>
        private string getEnd2UID(IObject objectData, string definition)
        {
            var retVal = string.Empty;
            var allRels = objectData.GetEnd1Relationships().GetRels(definition, ExpandRelationSource.Definition);
            foreach (IObject entry in allRels.GetEnd2s())
            {
                retVal = entry.Properties["UID"].ToDisplayString();
            }
            return retVal;
        }

        /// <summary>
        /// Pairs every end-1 object with its relationship, for relationships of this definition
        /// where obj is end 2. Each relationship object is cast to IRel through its "IRel"
        /// interface.
        /// </summary>
        private List<IObjectRel> GetEnd1ObjRels(IObject obj, string i_RelDef)
        {
            var retVal = new List<IObjectRel>();
            var rels = obj.GetEnd2Relationships().GetRels(i_RelDef);
            foreach(IObject entry in rels)
            {
                var entryToAdd = (IRel)entry.Interfaces["IRel"];
                retVal.Add(new IObjectRel(){IObject = entryToAdd.GetEnd1(), IRel = entryToAdd});
            }
            return retVal;
        }
        /// <summary>
        /// Mirror of GetEnd1ObjRels with obj as end 1. It passes ExpandRelationSource.Both, which
        /// GetEnd1ObjRels does not pass.
        /// </summary>
        private List<IObjectRel> GetEnd2ObjRels(IObject obj, string i_RelDef)
        {
            var retVal = new List<IObjectRel>();
            var rels = obj.GetEnd1Relationships().GetRels(i_RelDef, ExpandRelationSource.Both);
            foreach(IObject entry in rels)
            {
                var entryToAdd = (IRel)entry.Interfaces["IRel"];
                retVal.Add(new IObjectRel(){IObject = entryToAdd.GetEnd2(), IRel = entryToAdd});
            }
            return retVal;
        }
        /// <summary>
        /// Single-relationship form: pairs the one relationship that GetRel returns, where obj is
        /// end 2, with its end-1 object, or returns null when there is none.
        /// </summary>
        private IObjectRel GetEnd1ObjRel(IObject obj, string i_RelDef)
        {
            var tmp = obj.GetEnd2Relationships().GetRel(i_RelDef);
            if (tmp != null)
            {
                return new IObjectRel() { IRel = tmp, IObject = tmp.GetEnd1() };
            }
            return null;
        }
        /// <summary>
        /// Single-relationship form with obj as end 1, returning the end-2 object and its
        /// relationship, or null.
        /// </summary>
        private IObjectRel GetEnd2ObjRel(IObject obj, string i_RelDef)
        {
            var tmp = obj.GetEnd1Relationships().GetRel(i_RelDef);
            if (tmp != null)
            {
                return new IObjectRel() { IRel = tmp, IObject = tmp.GetEnd2() };
            }
            return null;
        }
        /// <summary>
        /// Sets the value through the Interfaces and Properties indexers; unlike
        /// DeleteRelationship, it calls Add on neither collection.
        /// </summary>
        internal void AddProperty(IObject obj, string i_InterfaceDef, string i_PropertyDef, string i_Value)
        {   
            obj.Interfaces[i_InterfaceDef].Properties[i_PropertyDef].SetValue(i_Value);
        }

        /// <summary>
        /// obj becomes end 1 and end2Object end 2 of a new relationship of definition relDefUID.
        /// </summary>
        internal IRel AddEnd2Relationship(string relDefUID, IObject obj, IObject end2Object)
        {
            return Utilities.CreateRel(_spfSessionData, relDefUID, obj, end2Object);
        }
        /// <summary>
        /// The arguments are swapped before CreateRel, so obj becomes end 2 and end1Object end 1.
        /// </summary>
        internal IRel AddEnd1Relationship(string relDefUID, IObject obj, IObject end1Object)
        {
            return Utilities.CreateRel(_spfSessionData, relDefUID, end1Object, obj);
        }
        
        /// <summary>
        /// Builds a DeleteInstruction object describing relToRemove, with deleteTransition recorded
        /// on it. The instruction is only returned, so the caller must add it to a container.
        /// </summary>
        private IObject DeleteRelationship(IRel relToRemove, string deleteTransition)
        {
            if (relToRemove == null)
            {   
                throw new ArgumentException("Relationship passed in is nothing");
            }

            // A fresh GUID serves as both name and description, so each instruction built here
            // gets a new name.
            var newRandomName = Guid.NewGuid().ToString();
            var retVal = Utilities.CreateObject(_spfSessionData, "DeleteInstruction", newRandomName, newRandomName, "Delete_" + relToRemove.IObject.UID, "");
            // The IRefObject properties identify the relationship by class "Rel", its UID, its
            // definition, and the UIDs of both ends.
            var refObject = retVal.Interfaces.Add("IRefObject");
            refObject.Properties.Add("RefClass").SetValue("Rel");
            refObject.Properties.Add("RefUID").SetValue(relToRemove.IObject.UID);
            refObject.Properties.Add("RefName").SetValue("");
            refObject.Properties.Add("RefDefUID").SetValue(relToRemove.DefUID);
            refObject.Properties.Add("RefUID1").SetValue(relToRemove.GetEnd1().UID);
            refObject.Properties.Add("RefUID2").SetValue(relToRemove.GetEnd2().UID);
            retVal.Interfaces.Add("IRefRel");
            retVal.Interfaces.Add("IInstruction");
            retVal.Interfaces.Add("IDeleteInstruction").Properties.Add("DeleteTransition").SetValue(deleteTransition);

            return retVal;
        }

        /// <summary>
        /// Resolves objectUID, links it to spfObject on the chosen end, and adds the new
        /// relationship object to spfContainer. A null from CreateRel becomes an exception.
        /// </summary>
        private void createRelationship(
            ContainerObjectDictionary spfContainer,
            string className,
            int relationshipEnd,
            IObject spfObject, string objectUID)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string nameOfClassAndMethod = String.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, type != null ? type.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);

            try
            {
                logger.LogEnter(nameOfClassAndMethod);
                var tmpObject = GetObjectByUID(objectUID);
                if (tmpObject == null)
                {
                    logger.LogError("Could not find SPF Object: " + objectUID);
                    logger.LogExit(nameOfClassAndMethod);
                    return;
                }
                IRel newRel;
                // With relationshipEnd 1 the resolved object becomes end 1 and spfObject end 2.
                // Any other value, such as 2 or 0, makes spfObject end 1 instead.
                if (relationshipEnd == 1)
                {
                    newRel = AddEnd1Relationship(className, spfObject, tmpObject);
                }
                else
                {
                    newRel = AddEnd2Relationship(className, spfObject, tmpObject);
                }
                if (newRel != null)
                {
                    spfContainer.Add(newRel.IObject);
                }
                else
                {
                    logger.LogExit(nameOfClassAndMethod);
                    throw new Exception("Unable to create IObject relationship");
                }
                logger.LogExit(nameOfClassAndMethod);
            }
            catch (Exception)
            {
                logger.LogExit(nameOfClassAndMethod);
                throw;
            }
        }

        /// <summary>
        /// Same as the UID overload but takes the related object directly, so no lookup is made.
        /// </summary>
        private void createRelationship(ContainerObjectDictionary spfContainer, string className, int relationshipEnd, IObject spfObject, IObject relationshipObject)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string nameOfClassAndMethod = String.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, type != null ? type.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(nameOfClassAndMethod);
                IRel newRel;
                if (relationshipEnd == 1)
                {
                    newRel = AddEnd1Relationship(className, spfObject, relationshipObject);
                }
                else
                {
                    newRel = AddEnd2Relationship(className, spfObject, relationshipObject);
                }
                if (newRel != null)
                {
                    spfContainer.Add(newRel.IObject);
                }
                else
                {
                    logger.LogExit(nameOfClassAndMethod);
                    throw new Exception("Unable to create IObject relationship");
                }
                logger.LogExit(nameOfClassAndMethod);
            }
            catch (Exception)
            {
                logger.LogExit(nameOfClassAndMethod);
                throw;
            }
        }

        /// <summary>
        /// Finds the one relationship of this definition where spfObject is end 1, and has the
        /// container create a delete instruction with transition "Deleted". It throws when no such
        /// relationship exists.
        /// </summary>
        private void deleteRelationship(ContainerObjectDictionary spfContainer, string className, IObject spfObject)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string nameOfClassAndMethod = String.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, type != null ? type.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(nameOfClassAndMethod);
                var existingRel = GetEnd2ObjRel(spfObject, className);
                if (existingRel != null)
                {
                    spfContainer.CreateDeleteInstruction(existingRel.IRel, "Deleted");
                }
                else
                {
                    logger.LogExit(nameOfClassAndMethod);
                    throw new Exception("Could not find existingRelationship: " + className);
                }
                logger.LogExit(nameOfClassAndMethod);
            }
            catch (Exception)
            {
                logger.LogExit(nameOfClassAndMethod);
                throw;
            }
        }

        /// <summary>
        /// Replaces the relationship of this definition on the chosen end when its UID differs from
        /// relationshipUID. For existing A and new A, nothing happens. For A and B, A is terminated
        /// and B is linked. For A and empty, A is only terminated. For none and B, B is only
        /// linked.
        /// </summary>
        private void updateRelationship(ContainerObjectDictionary spfContainer, string className, int relationshipEnd, IObject spfObject, string relationshipUID)
        {
            Type type = MethodBase.GetCurrentMethod().ReflectedType;
            string nameOfClassAndMethod = String.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, type != null ? type.FullName : String.Empty, MethodBase.GetCurrentMethod().Name);
            try
            {
                logger.LogEnter(nameOfClassAndMethod);
                string existingUID = string.Empty;
                // relationshipEnd 1 reads the end-1 UID, with spfObject as end 2; any other value
                // reads the end-2 UID.
                if (relationshipEnd == 1)
                {
                    existingUID = getEnd1UID(spfObject, className);
                }
                else
                {
                    existingUID = getEnd2UID(spfObject, className);
                }
                // Did it change?
                if (!existingUID.Equals(relationshipUID))
                {
                    IObjectRel existingRel = null;
                    if (relationshipEnd == 1)
                    {
                        existingRel = GetEnd1ObjRel(spfObject, className);
                    }
                    else
                    {
                        existingRel = GetEnd2ObjRel(spfObject, className);
                    }

                    // remove the old one, if it exists
                    if (existingRel != null)
                    {
                        // The old relationship becomes a "Terminated" delete instruction built
                        // here and is added to the container. Only the one relationship that
                        // GetRel returns is covered.
                        var deleteInstruction = DeleteRelationship(existingRel.IRel, "Terminated");
                        if(deleteInstruction != null)
                        {
                            spfContainer.Add(deleteInstruction);
                        }
                    }

                    // add the new one
                    if (!relationshipUID.IsNullOrEmpty())
                    {
                        // GetObjectByUID throws for an unknown UID, and that exception is rethrown
                        // after the delete instruction above may already be in the container.
                        var newObject = GetObjectByUID(relationshipUID);
                        IRel newRel;
                        if (relationshipEnd == 1)
                        {
                            newRel = AddEnd1Relationship(className, spfObject, newObject);
                        }
                        else
                        {
                            newRel = AddEnd2Relationship(className, spfObject, newObject);
                        }
                        if (newRel != null)
                        {
                            spfContainer.Add(newRel.IObject);
                        }
                        else
                        {
                            logger.LogExit(nameOfClassAndMethod);
                            throw new Exception("Unable to create IObject relationship");
                        }
                    }
                }
                logger.LogExit(nameOfClassAndMethod);
            }
            catch (Exception)
            {
                logger.LogExit(nameOfClassAndMethod);
                throw;
            }
        }

        #endregion
    }
}
