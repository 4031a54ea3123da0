/*
 * Static client-side helpers for SPF workflows, used to look up, attach, act on and edit workflows
 * and their steps. Read helpers walk relationship chains from a step or workflow, such as step to
 * step definition to step class to step type, and from a step to its recipients and then to their
 * users and roles. Server-side actions each build a named ServerRequest, add the object's XML node
 * plus any query elements, run Execute, and usually turn a failure into a thrown exception. Local
 * edits gather creates, deletes and property changes in a ContainerObjectDictionary and persist
 * them with one Commit, done here or left to the caller. The only shared state is the NLog logger.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

using SPF.Client.Administration;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Model;
using RENVATEC.Data;

namespace RENVATEC.Data.SPFHelper
{
    /// <summary>
    /// Holds no state besides the logger, so every method works only on the objects and session it
    /// is given.
    /// </summary>
    public static class RENVATECWorkflowManager
    {
        /// <summary>
        /// Answers from the schema, not the instance: it finds the object's class definition in the
        /// session's client schema and checks whether any interface that class realizes is named
        /// ISPFWorkflowItem. A null object, or a class with no such interface, gives false.
        /// </summary>
        public static bool IsObjectWorkflowSupported(IObject pobjIObject)
        {
            if (pobjIObject != null)
            {
                //Get all the interfaces this class definition realizes
                IObjectEnumerator objIObjectEnumerator = pobjIObject.SPFSession.ClientSchema[pobjIObject.ClassDefinitionUID].IObject.GetEnd1Relationships().GetRels("Realizes", ExpandRelationSource.Dest).GetEnumerator();
                // The loop stops at the first matching interface; if the enumeration ends with no
                // match, control falls through to the false return.
                while (objIObjectEnumerator.MoveNext())
                {
                    // Check to see if ISPFWorkflowItem is one of these interfaces
                    if (objIObjectEnumerator.Value.Name == "ISPFWorkflowItem")
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Asks the custom RENVATECWorkflowAPI request for the workflows that can be attached to
        /// objects of the named interface, optionally narrowed to one factory. The reply's
        /// Reply/Container node is turned into a dictionary of workflow objects.
        /// </summary>
        public static IObjectDictionary GetWorkflowsForInterface(SPFSession spfSession, string ineterfaceName, string pstrFactoryUID = "")
        {
            try
            {
                ServerRequest objServerRequest = new ServerRequest(spfSession, "RENVATECWorkflowAPI");
                objServerRequest.AddQueryElement("WorkflowAPI", "GetWorkflowsForAttach");
                objServerRequest.AddQueryElement("InterfaceDef", ineterfaceName);
                // The default factory UID is an empty string, and both null and empty skip this
                // element, so the server gets no FactoryUID filter unless a real value is passed.
                if (!string.IsNullOrEmpty(pstrFactoryUID))
                {
                    objServerRequest.AddQueryElement("FactoryUID", pstrFactoryUID);
                }
                objServerRequest.Execute();

                // Execute does not throw on a server-reported failure by itself; this check turns
                // such failures into an exception, so the caller never gets a dictionary built
                // from a failed reply.
                if (objServerRequest.HasFailures())
                {
                    throw objServerRequest.GetFailureException();
                }
                return spfSession.InstantiateContainer(objServerRequest.Response.SelectSingleNode("Reply/Container"));
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                // A bare throw re-raises the caught exception after logging it, so the caller
                // still sees the original error, including failures raised just above.
                throw;
            }
        }

        public static IObjectDictionary GetWorkflowsForObject(IObject spfObject)
        {
            // Unlike GetWorkflowsForInterface, this sends the whole object node to the
            // GetWorkflowsForAttach request and has no failure check, so the reply container is
            // parsed however the request ended.
            ServerRequest objServerRequest = new ServerRequest(spfObject.SPFSession, "GetWorkflowsForAttach");
            objServerRequest.AddQueryElement(spfObject.GetObjectNode());
            objServerRequest.Execute();
            return spfObject.SPFSession.InstantiateContainer(objServerRequest.Response.SelectSingleNode("Reply/Container"));

        }

        /// <summary>
        /// Follows the workflow's SPFWorkflowFirstStep relationship to its end-2 object. A null
        /// workflow gives null; a non-null workflow is expected to have that relationship, because
        /// the result of GetRel is used without a check.
        /// </summary>
        public static IObject GetWorkflowFirstStep(IObject workflowObject)
        {

            IObject firstStep = null;
            if( workflowObject != null )
            {
                firstStep = workflowObject.GetEnd1Relationships().GetRel("SPFWorkflowFirstStep").GetEnd2();
            }
            return firstStep;
        }

        //Get Tasks in the inbox for the logged in user
        public static IObjectDictionary GetToDoListObjects(SPFSession spfSession)
        {
            // The session's QueryBySelectedConfigsOnly setting goes to the request constructor,
            // and the user's inbox configuration-filtering value is sent as text, so the inbox
            // follows the session's configuration settings.
            ServerRequest objServerRequest = new ServerRequest(spfSession, "GetWorkflowStepsForLoginUser", spfSession.QueryBySelectedConfigsOnly);
            objServerRequest.AddQueryElement("ConfigurationFilter", spfSession.UserInboxConfigurationFiltering.ToString()); 
            // Only steps with the step status code "RS" are requested, and rows are shaped by the
            // InboxColumnSet column set.
            objServerRequest.AddQueryElement("StepStatus", "RS");
            objServerRequest.AddQueryElement("ColumnSet", "InboxColumnSet");
            objServerRequest.Execute();
            // This reply carries its objects under Reply/Objects rather than Reply/Container,
            // which is the node the other queries here read.
            return (IObjectDictionary) new ContainerObjectDictionary(ref spfSession).InstantiateContainer(objServerRequest.Response.SelectSingleNode("Reply/Objects"));
        }

        /// <summary>
        /// Gets the inbox steps linked to one workflow item. Returns null in two cases: a null
        /// item, and a reply with no Reply/Container node. Callers must therefore test for null,
        /// not for an empty dictionary.
        /// </summary>
        public static IObjectDictionary GetWFStepsForObject(IObject workflowItem)
        {

            if ( workflowItem == null)
            {
                return null;
            }

            SPFSession objSPFSession = workflowItem.SPFSession;

            // The GetInboxForObject request takes an objects node, so the single item is first
            // wrapped in a one-entry dictionary to produce one.
            ObjectDictionary objInboxObjects = new ObjectDictionary(ref objSPFSession);
            objInboxObjects.Add(workflowItem);

            ServerRequest objServerRequest = new ServerRequest(objSPFSession, "GetInboxForObject");
            objServerRequest.AddQueryElement(objInboxObjects.GetObjectsNode());
            objServerRequest.Execute();

            ContainerObjectDictionary objInboxObjColl = new ContainerObjectDictionary(ref objSPFSession);
           
            // The container's child nodes are instantiated one by one with InstantiateObjects,
            // giving the objects inside the container rather than a dictionary built from the
            // container node itself.
            if (objServerRequest.Response.SelectSingleNode("Reply/Container") != null)
            {
                return objInboxObjColl.InstantiateObjects(objServerRequest.Response.SelectSingleNode("Reply/Container").ChildNodes);
            }

            return null;

        }

        /// <summary>
        /// Loads a workflow with its steps for display. The request name depends on whether the
        /// object carries the ISPFWorkflowItem interface, and a reply without Reply/Container gives
        /// null.
        /// </summary>
        public static IObjectDictionary GetWorkflowForView(IObject pobjWFIObject)
        {
            string strRequsetType = "GetWorkflowForView";

            // Objects that carry ISPFWorkflowItem are sent to "@GetLatestWorkflowForView"; any
            // other object, such as a workflow object itself, keeps the default GetWorkflowForView
            // request.
            if (pobjWFIObject.Interfaces.Contains("ISPFWorkflowItem"))
            {
                strRequsetType = "@GetLatestWorkflowForView";
            }

            ServerRequest objServerRequest = new ServerRequest(pobjWFIObject.SPFSession, strRequsetType);
            objServerRequest.AddQueryElement(pobjWFIObject.GetObjectNode());
            objServerRequest.Execute();
            SPFSession spfSession = pobjWFIObject.SPFSession;
            ContainerObjectDictionary objInboxObjColl = new ContainerObjectDictionary(ref spfSession);
            if (objServerRequest.Response.SelectSingleNode("Reply/Container") != null)
            {
                return objInboxObjColl.InstantiateContainer(objServerRequest.Response.SelectSingleNode("Reply/Container"));
            }
            return null;
        }

        /// <summary>
        /// Sends the object and a chosen workflow template to the RENVATECAttachWorkflow request
        /// and throws the request's failure exception if the server reports one. Nothing is
        /// returned.
        /// </summary>
        public static void AttachWorkflow(IObject spfObject, IObject workflowTemplate)
        {
            ServerRequest objServerRequest = new ServerRequest(spfObject.SPFSession, "RENVATECAttachWorkflow");
            objServerRequest.AddQueryElement(spfObject.GetObjectNode());

            XmlElement objWFTemplate = objServerRequest.Request.CreateElement("WorkflowTemplate");
            // The template's node belongs to a different XmlDocument, so it is deep-copied into
            // the request document with ImportNode; System.Xml refuses to append a node owned by
            // another document.
            objWFTemplate.AppendChild(objServerRequest.Request.ImportNode(workflowTemplate.GetObjectNode(), true));

            objServerRequest.AddQueryElement(objWFTemplate);
            objServerRequest.Execute();
            // Failures become an exception here, so a normal return means the server reported no
            // failure for the attach.
            if (objServerRequest.HasFailures())
            {
                throw objServerRequest.GetFailureException();
            }
        }

        /// <summary>
        /// Same RENVATECAttachWorkflow request as AttachWorkflow, but it sends a whole dictionary
        /// of edited workflow objects instead of a template. A dictionary of the kind
        /// GetClientModifiedWorkflow builds has this type.
        /// </summary>
        public static void AttachWorkflowAfterEdit(IObject spfObject, IObjectDictionary pobjModifiedWorkflowContainer)
        {
            ServerRequest objServerRequest = new ServerRequest(spfObject.SPFSession, "RENVATECAttachWorkflow");
            objServerRequest.AddQueryElement(spfObject.GetObjectNode());
            objServerRequest.AddQueryElement(pobjModifiedWorkflowContainer.GetNode());
            // "RunAsync" is sent as the literal text "False", so the server is asked to run the
            // attach synchronously.
            objServerRequest.AddQueryElement("RunAsync", "False");
            objServerRequest.Execute();
            if (objServerRequest.HasFailures())
            {
                throw objServerRequest.GetFailureException();
            }
        }

        /// <summary>
        /// Returns the first end-2 object of the step's SPFWorkflowStepStepDef relationships, or
        /// null when the step is null or has none. If there are several, only the first one in the
        /// dictionary is used.
        /// </summary>
        public static IObject GetStepStepDef(IObject pobjWFStep)
        {
            IObject objStepDef = null;
            if( pobjWFStep != null )
            {
                IObjectDictionary stepDefs = pobjWFStep.GetEnd1Relationships().GetRels("SPFWorkflowStepStepDef").GetEnd2s();
                // Checking Count before indexing keeps a step with no step definition from
                // throwing and gives null instead.
                if( stepDefs.Count > 0 )
                {
                    objStepDef = stepDefs[0];
                }
            }
            return objStepDef;
        }

        /// <summary>
        /// Moves from a step to its step class in two hops: GetStepStepDef first, then the
        /// SPFStepDefStepClass relationship. Null comes back when the step or its definition is
        /// missing.
        /// </summary>
        public static IObject GetStepStepClass(IObject pobjWFStep)
        {
            IObject objStepClass = null;

            IObject objStepDef = GetStepStepDef(pobjWFStep);
            if( objStepDef != null )
            {
                // The relationship is first looked up as Dest; only when that gives null is the
                // Origin lookup used, and that result is dereferenced without a check, so the
                // class relationship must exist from one side.
                if ( objStepDef.GetEnd1Relationships().GetRel("SPFStepDefStepClass", ExpandRelationSource.Dest) == null)
                { 
                    objStepClass = objStepDef.GetEnd1Relationships().GetRel("SPFStepDefStepClass", ExpandRelationSource.Origin).GetEnd2();
                }
                else 
                {
                    objStepClass = objStepDef.GetEnd1Relationships().GetRel("SPFStepDefStepClass", ExpandRelationSource.Dest).GetEnd2();
                }
                
            }
            return objStepClass;
        }

        /// <summary>
        /// Gives the name of the step type linked to a step class, using the same Dest-then-Origin
        /// lookup as GetStepStepClass. The class must not be null.
        /// </summary>
        public static string GetStepClassStepType(IObject pobjStepClass)
        {
            IObject step = null;
            
            // When no Dest relationship exists, the Origin relationship must exist, because its
            // GetEnd2 call is made without a null check.
            if (pobjStepClass.GetEnd1Relationships().GetRel("SPFStepClassStepType", ExpandRelationSource.Dest) == null)
            {
                step = pobjStepClass.GetEnd1Relationships().GetRel("SPFStepClassStepType", ExpandRelationSource.Origin).GetEnd2();
            }
            else
            {
                step = pobjStepClass.GetEnd1Relationships().GetRel("SPFStepClassStepType", ExpandRelationSource.Dest).GetEnd2();
            }
            
            // An empty string, not null, signals a relationship whose end-2 object is missing, so
            // callers can pass the result straight to string methods.
            if (step == null)
            { 
                return string.Empty; 
            }
            return step.Name;
        }

        /// <summary>
        /// Performs both hops of GetStepStepClass and then GetStepClassStepType inline in one
        /// method, and returns the step type's name. A step with no step definition gives an empty
        /// string. The step itself must not be null.
        /// </summary>
        public static string GetStepTypeName(IObject pstrWFStep)
        {
            IObjectDictionary objColl = pstrWFStep.GetEnd1Relationships().GetRels("SPFWorkflowStepStepDef").GetEnd2s();

            if (objColl.Count > 0)
            {
                IObject objStepDef = objColl[0];

                IObject objStepClass = null;

                // This is the same Dest-then-Origin choice as in GetStepStepClass, written inline;
                // any change to that rule must be made in both places.
                if (objStepDef.GetEnd1Relationships().GetRel("SPFStepDefStepClass", ExpandRelationSource.Dest) == null)
                {
                    objStepClass = objStepDef.GetEnd1Relationships().GetRel("SPFStepDefStepClass", ExpandRelationSource.Origin).GetEnd2();
                }
                else
                {
                    objStepClass = objStepDef.GetEnd1Relationships().GetRel("SPFStepDefStepClass", ExpandRelationSource.Dest).GetEnd2();
                }
                
                IObject objStepType = null;

                if (objStepClass.GetEnd1Relationships().GetRel("SPFStepClassStepType", ExpandRelationSource.Dest) == null)
                {
                    objStepType = objStepClass.GetEnd1Relationships().GetRel("SPFStepClassStepType", ExpandRelationSource.Origin).GetEnd2();
                }
                else 
                {
                    objStepType = objStepClass.GetEnd1Relationships().GetRel("SPFStepClassStepType", ExpandRelationSource.Dest).GetEnd2();
                }
                // The type name returned here is a code such as "W" or "P", which
                // GetStepTypeDisplay(string) turns into a label.
                return objStepType.Name;
            }
            
            return string.Empty;
        }

        /// <summary>
        /// Builds a short text list of who a step is assigned to. For a step that is not a template
        /// step, recipients of its expanded parallel steps are added after its own. The result is
        /// cut to 30 characters followed by "...".
        /// </summary>
        public static string GetAssignTo(ISPFWorkflowStep pobjWFStep)
        {
            string assignedTo = string.Empty;
            if (pobjWFStep != null)
            {
                assignedTo = GetAssignToForStep(pobjWFStep.IObject);

                // Template steps are not expanded, so only their own recipients are listed.
                if (!pobjWFStep.IObject.Interfaces.Contains("ISPFWorkflowTemplateStep"))
                {
                    assignedTo = GetAssignToForExpanedSteps(pobjWFStep.IObject, assignedTo);
                }

            }
            // Example: a 42-character list becomes its first 30 characters plus "...", 33
            // characters in all; a list of 30 characters or fewer is returned whole. The
            // null-conditional keeps a null result from throwing here.
            if (assignedTo?.Length > 30)
            {
                return assignedTo.Substring(0, 30) + "...";
            }
            return assignedTo;
        }

        /// <summary>
        /// Joins the names of the users on each of the step's recipients with commas. Role names,
        /// marked with a leading "*", are added only while nothing has been collected yet. Example:
        /// users U1 and U2 give "U1,U2"; a recipient with no users and role R1 gives "*R1".
        /// </summary>
        private static string GetAssignToForStep(IObject i_PobjWfStep)
        {

            string assignedTo = string.Empty;
            //Get the list of step receipients
            IObjectEnumerator objStepRecipients = i_PobjWfStep.GetEnd1Relationships().GetRels("SPFWorkflowStepStepRecipient", ExpandRelationSource.Dest).GetEnd2s().GetEnumerator();

            while (objStepRecipients.MoveNext())
            {
                IObject objSRecipient = objStepRecipients.Value;
                // Get the list of users and append to AssignedTo
                IObjectEnumerator objUsers = objSRecipient.GetEnd1Relationships().GetRels("SPFRecipientUser", ExpandRelationSource.Dest).GetEnd2s().GetEnumerator();

                // Each user name extends the shared assignedTo string, and only the first name
                // avoids a leading comma.
                while (objUsers.MoveNext())
                {
                    // If not first value append a comma
                    if (string.IsNullOrEmpty(assignedTo))
                    {
                        assignedTo = objUsers.Value.Name;
                    }
                    else
                    {
                        assignedTo = assignedTo + "," + objUsers.Value.Name;
                    }
                }
                //Only if there are no users, fetch roles, else just fetch users.
                if (string.IsNullOrEmpty(assignedTo)) 
                {
                    //Get the list of roles and append to AssignedTo
                    IObjectEnumerator objRoles = objSRecipient.GetEnd1Relationships().GetRels("SPFRecipientRole", ExpandRelationSource.Dest).GetEnd2s().GetEnumerator();

                    // The role check before this loop tests the string built so far, not this
                    // recipient alone, so once an earlier recipient has added any name, later
                    // recipients' roles are skipped.
                    while (objRoles.MoveNext())
                    {
                        if (string.IsNullOrEmpty(assignedTo))
                        {
                            // Appending * in the roles to identify a role in the list
                            assignedTo = "*" + objRoles.Value.Name;
                        }
                        else
                        {
                            assignedTo = assignedTo + ",*" + objRoles.Value.Name;
                        }
                    }
                }
            }
            return assignedTo;
        }

        /// <summary>
        /// Appends the recipient text of each expanded parallel step to the text already built for
        /// the parent step. Example: parent "U1" and parallel steps giving "U2" and "" produce
        /// "U1,U2".
        /// </summary>
        private static string GetAssignToForExpanedSteps(IObject i_PobjWfStep, string i_PstrAssignedTo)
        {
            // Get Expanded Steps
            IObjectDictionary objParallelSteps = i_PobjWfStep.GetEnd1Relationships().GetRels("SPFWorkflowStepExpandedParallelStep", ExpandRelationSource.Dest).GetEnd2s();
            if (objParallelSteps.Count > 0)
            {
                IObjectEnumerator objExpandedSteps = objParallelSteps.GetEnumerator();

                while (objExpandedSteps.MoveNext())
                {
                    string parallelStepAssignedTo = GetAssignToForStep(objExpandedSteps.Value);

                    // Parallel steps with no recipients add nothing, so no empty entry or double
                    // comma appears.
                    if (!string.IsNullOrEmpty(parallelStepAssignedTo))
                    {
                        if (string.IsNullOrEmpty(i_PstrAssignedTo))
                        {
                            i_PstrAssignedTo = parallelStepAssignedTo;
                        }
                        else
                        {
                            i_PstrAssignedTo = i_PstrAssignedTo + "," + parallelStepAssignedTo;
                        }
                    }
                }
            }
            return i_PstrAssignedTo;
        }


        /// <summary>
        /// Another way to format a step's assignees: all roles first, each as "*" plus the name,
        /// then all users, separated by ", ". Example: role R1 and user U1 give " *R1, U1", with a
        /// leading space before the first role. There is no length limit here.
        /// </summary>
        public static string GetAssignTo2(ISPFWorkflowStep pobjWFStep)
        {
            string assignedTo = string.Empty;

            if (pobjWFStep == null)
            {
                return assignedTo;
            }

            // The private GetAssignTo overload collects the role end-2 objects from every
            // recipient of the step, not only the first.
            IObjectEnumerator objRoles = GetAssignTo(pobjWFStep, "SPFRecipientRole").GetEnumerator();

            while (objRoles.MoveNext())
            {
                if (string.IsNullOrEmpty(assignedTo))
                {
                    assignedTo = " *" + objRoles.Value.Name;
                }
                else
                {
                    assignedTo = assignedTo + ", *" + objRoles.Value.Name;
                }
            }

            // Users are appended after roles, and when there are no roles the first user starts
            // the string with no separator.
            IObjectEnumerator objUsers = GetAssignTo(pobjWFStep, "SPFRecipientUser").GetEnumerator();

            while (objUsers.MoveNext())
            {
                if (string.IsNullOrEmpty(assignedTo))
                {
                    assignedTo = objUsers.Value.Name;
                }
                else
                {
                    assignedTo = assignedTo + ", " + objUsers.Value.Name;
                }
            }
            return assignedTo;
        }

        /// <summary>
        /// Collects the end-2 objects of the given relationship from every recipient of the step
        /// into one new dictionary. Only SPFRecipientUser and SPFRecipientRole are accepted; any
        /// other name gives an empty dictionary, and a null step gives null.
        /// </summary>
        private static IObjectDictionary GetAssignTo(ISPFWorkflowStep pobjWFStep, string pstrAssignedRelDef)
        {
            IObjectDictionary objAssigned = null;

            if (pobjWFStep != null)
            {
                //Get the list of step receipients
                SPFSession spfSession = pobjWFStep.IObject.SPFSession;
                objAssigned = new ObjectDictionary(ref spfSession);
                IObjectEnumerator objStepRecipients = pobjWFStep.IObject.GetEnd1Relationships().GetRels("SPFWorkflowStepStepRecipient", ExpandRelationSource.Dest).GetEnd2s().GetEnumerator();

                while (objStepRecipients.MoveNext())
                {
                    IObject objStepRecipient = objStepRecipients.Value;
                    // Get the list of users and append to AssignedTo
                    if (pstrAssignedRelDef == "SPFRecipientUser" || pstrAssignedRelDef == "SPFRecipientRole")
                    {
                        // AddRange merges the participants of each recipient in turn, so a user on
                        // two recipients is offered to the dictionary twice.
                        objAssigned.AddRange(objStepRecipient.GetEnd1Relationships().GetRels(pstrAssignedRelDef).GetEnd2s());
                    }
                }
            }
            return objAssigned;
        }

        /// <summary>
        /// Returns the workflow that owns a step by following SPFWorkflowWorkflowStep backwards to
        /// its end-1 object. A non-null step must belong to a workflow, because element [0] is read
        /// without checking the count.
        /// </summary>
        public static IObject GetWorkflowByStep(ISPFWorkflowStep pobjStep)
        {
            if (pobjStep != null)
            {
                return pobjStep.IObject.GetEnd2Relationships().GetRels("SPFWorkflowWorkflowStep", ExpandRelationSource.Dest).GetEnd1s()[0];
            }
            return null;
        }

        /// <summary>
        /// Returns the first end-2 object of the step's EDG_StepWorkflowItem edge, or null for a
        /// null step or when there is none.
        /// </summary>
        public static IObject GetWorkflowItemByStep(ISPFWorkflowStep pobjStep)
        {
            if (pobjStep != null)
            {
                IObjectDictionary objWorkFlowItems = pobjStep.IObject.GetEnd1Relationships().GetRels("EDG_StepWorkflowItem", ExpandRelationSource.Dest).GetEnd2s();

                if (objWorkFlowItems.Count > 0)
                {
                    return objWorkFlowItems[0];
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the first end-2 object of the step's SPFObjectWorkflowStepWorkflowStepChkLst
        /// relationship. Null comes back for a null step or a step with no checklist.
        /// </summary>
        public static IObject GetCheckListForStep(ISPFWorkflowStep pobjStep)
        {
            if (pobjStep != null)
            {
                IObjectDictionary objWorkFlowItems = pobjStep.IObject.GetEnd1Relationships().GetRels("SPFObjectWorkflowStepWorkflowStepChkLst").GetEnd2s();

                if (objWorkFlowItems.Count > 0)
                {
                    return objWorkFlowItems[0];
                }
            }
            return null;
        }

        /// <summary>
        /// Follows SPFWorkflowStepSuccessStep from the step and returns the first successor's
        /// ISPFWorkflowStep interface. Callers may pass Origin to change which side of the
        /// relationship is expanded.
        /// </summary>
        public static ISPFWorkflowStep GetNextWFStep(ISPFWorkflowStep pobjWFStep, ExpandRelationSource relSource = ExpandRelationSource.Dest)
        {
            IObjectDictionary nextStep = null;
            if (pobjWFStep != null)
            {
                nextStep = pobjWFStep.IObject.GetEnd1Relationships().GetRels("SPFWorkflowStepSuccessStep", relSource).GetEnd2s();
            }
            if (nextStep != null && nextStep.Count > 0)
            {
                // When a step has several success steps, only the first in the dictionary is
                // returned; null is returned for a null step or when there are none.
                return (ISPFWorkflowStep)nextStep[0].Interfaces["ISPFWorkflowStep"];
            }
            return null;
        }

        /// <summary>
        /// Sends one inbox action for a group of steps; the request name is the enum member's name,
        /// so each WorkflowActionType member must match a server request type. Failures are logged
        /// and rethrown.
        /// </summary>
        private static void ToDoListStepAction(WorkflowActionType ptypCommand, IObjectDictionary pobjSteps, string pstrComments, string pstrMsgToNextStep)
        {
            try
            {
                ServerRequest objRequested = new ServerRequest(pobjSteps.SPFSession, ptypCommand.ToString());
                objRequested.AddQueryElement(pobjSteps.GetObjectsNode());
                // The Unclaim action is sent without the comment and message elements; every other
                // action sends both, even when they are null or empty.
                if (ptypCommand != WorkflowActionType.Unclaim)
                {
                    objRequested.AddQueryElement("Comments", pstrComments);
                    objRequested.AddQueryElement("MessageToNextStep", pstrMsgToNextStep);
                }

                objRequested.Execute();
                // Turns a failure reported by the server into an exception; the catch below logs
                // it before passing it on.
                if (objRequested.HasFailures())
                {
                    throw objRequested.GetFailureException();
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);

                // Rethrows the same exception object after logging, so callers still receive the
                // request's failure exception.
                throw ex;
            }
        }

        /// <summary>
        /// Public entry point for a single step: it wraps the step in a one-entry dictionary and
        /// calls the group overload. A null step does nothing and raises no error.
        /// </summary>
        public static void ToDoListStepAction(WorkflowActionType ptypCommand, IObject pobjStep, string pstrComments, string pstrMsgToNextStep)
        {
            if (pobjStep != null)
            {
                SPFSession objSession = pobjStep.SPFSession;
                // The dictionary is built on the step's own session, so the group overload creates
                // its request on that session through pobjSteps.SPFSession.
                IObjectDictionary objColl = new ObjectDictionary(ref objSession);
                objColl.Add(pobjStep);
                ToDoListStepAction(ptypCommand, objColl, pstrComments, pstrMsgToNextStep);
            }
        }

        /// <summary>
        /// Finds a workflow on the item whose status display string is not "WF-C". A document
        /// version is first replaced by its revision. Null is returned when no such workflow is
        /// found. The argument itself must not be null.
        /// </summary>
        public static IObject GetActiveWorkflow(IObject pobjWorkflowItem)
        {
            IObject workflowItem = null;
            IObject objIObject = null;

            // Workflows hang off the document revision, not the version, so a version is
            // redirected to its revision before the relationships are read.
            if (pobjWorkflowItem.Interfaces.Contains("ISPFDocumentVersion"))
            {
                objIObject = ((ISPFDocumentVersion)pobjWorkflowItem.Interfaces["ISPFDocumentVersion"]).GetDocumentRevision().IObject;
            }
            else
            {
                objIObject = pobjWorkflowItem;
            }

            if (objIObject != null)
            {
                if (objIObject.Interfaces.Contains("ISPFWorkflowItem"))
                {
                    // Only the presence of the SPFActiveWorkflowCount property is checked here,
                    // not its value; IsObjectInWorkflow is the method that compares the count.
                    if (objIObject.Interfaces["ISPFWorkflowItem"].Properties["SPFActiveWorkflowCount"] != null)
                    {
                        IObjectEnumerator objWorkFlows = objIObject.GetEnd1Relationships().GetRels("SPFItemWorkflow").GetEnd2s().GetEnumerator();

                        while (objWorkFlows.MoveNext())
                        {
                            // The first workflow whose status differs from "WF-C" is returned, and
                            // the loop stops there.
                            if (objWorkFlows.Value.Interfaces["ISPFObjectWorkflow"].Properties["SPFWorkflowStatus"].ToDisplayString() != "WF-C")
                            {
                                //If there is already an active workflow, then dont allow to attach a new one.
                                workflowItem = objWorkFlows.Value;
                                break;
                            }
                        }
                    }
                }
            }
            return workflowItem;
        }

        /// <summary>
        /// Sends the step node and the target users or roles to the request named after
        /// WorkflowActionType.ReassignStep. A reported failure is thrown as an exception.
        /// </summary>
        public static void StepReassign(IObject pobjWFStepObj, IObjectDictionary pobjReAssignTo)
        {
            ServerRequest objCommand = new ServerRequest(pobjWFStepObj.SPFSession, WorkflowActionType.ReassignStep.ToString());
            objCommand.AddQueryElement(pobjWFStepObj.GetObjectNode());
            objCommand.AddQueryElement(pobjReAssignTo.GetObjectsNode());
            objCommand.Execute();
            if (objCommand.HasFailures())
            {
                throw objCommand.GetFailureException();
            }
        }

        /// <summary>
        /// Returns true only when the step's claimed indicator exists and is false, and its
        /// group-assignment indicator is one of the one-user-per-step or one-user-per-role values,
        /// with or without the e1 prefix. Every other case, including a missing indicator, returns
        /// false.
        /// </summary>
        public static bool StepNeedsClaim(IObject pobjWFStep)
        {
            // A missing SPFStepClaimedInd property means claiming does not apply, so the method
            // goes straight to false.
            if (pobjWFStep.Interfaces["ISPFObjectWorkflowStep"].Properties["SPFStepClaimedInd"] != null)
            {
                if (!(pobjWFStep.Interfaces["ISPFObjectWorkflowStep"].Properties["SPFStepClaimedInd"].ToBoolean()))
                {
                    string strGrpAssgnInd = string.Empty;

                    // Get the Group Assignment Indicator from the step
                    if (pobjWFStep.Interfaces["ISPFWorkflowStep"].Properties["SPFStepGroupAssignInd"] != null)
                    {
                        strGrpAssgnInd = pobjWFStep.Interfaces["ISPFWorkflowStep"].Properties["SPFStepGroupAssignInd"].ToDisplayString();
                    }

                    // Both spellings of each value are accepted, one with the "e1" prefix and one
                    // without, so either form stored on the step matches.
                    if (strGrpAssgnInd == "e1OneUserPerStep" || strGrpAssgnInd == "OneUserPerStep")
                    {
                        return true;
                    }
                    else if (strGrpAssgnInd == "e1OneUserPerRole" || strGrpAssgnInd == "OneUserPerRole")
                    {
                        // For the per-role setting the method returns true whether or not a
                        // participant of class SPFRole is found.
                        IObjectEnumerator objParticpants = pobjWFStep.GetEnd1Relationships().GetRels("EDG_SPFWFStepParticipant").GetEnd2s().GetEnumerator();
                        while (objParticpants.MoveNext())
                        {
                            if (objParticpants.Value.ClassDefinitionUID == "SPFRole")
                            {
                                return true;
                            }
                        }
                        //Even if no roles returned, return true since the step was assigned to the role and not users directly.
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Turns a step into its display label by taking its step type code through GetStepTypeName
        /// and mapping it through the string overload.
        /// </summary>
        public static string GetStepTypeDisplay(IObject pobjWFStep)
        {
            return GetStepTypeDisplay(GetStepTypeName(pobjWFStep));
        }

        /// <summary>
        /// Maps a one-letter step type code to a label, ignoring case, so "v" and "V" both give
        /// "Vote". Unknown codes, including the empty string, give "". The argument must not be
        /// null because ToUpper is called on it.
        /// </summary>
        public static string GetStepTypeDisplay(string pstrType)
        {
            // ToUpper uses the current culture, so the comparison works on the upper-cased form of
            // the code.
            switch (pstrType.ToUpper())
            {
                case "W":
                    return "Work";
                case "P":
                    return "Process";
                case "I":
                    return "Information";
                case "V":
                    return "Vote";

                default:
                    return "";
            }
        }

        /// <summary>
        /// Asks the server for the users and roles a step can be reassigned to. Errors are returned
        /// instead of thrown: on success the string is empty, and on failure both dictionaries are
        /// null and the string holds the message.
        /// </summary>
        internal static Tuple<IObjectDictionary, IObjectDictionary, string> GetUsersAndRolesForStepReassignment(IObject pobjWorkflowStep)
        {
            try
            {
                ServerRequest objCommand = new ServerRequest(pobjWorkflowStep.SPFSession, "GetUsersAndRolesForStepReassignment");
                objCommand.AddQueryElement(pobjWorkflowStep.GetObjectNode());
                objCommand.Execute();
                // Users and roles come back in separate reply nodes, Reply/Users and Reply/Roles,
                // and each node is instantiated on its own.
                ObjectDictionary objUsers = pobjWorkflowStep.SPFSession.InstantiateContainer(objCommand.Response.SelectSingleNode("Reply/Users"));
                ObjectDictionary objRoles = pobjWorkflowStep.SPFSession.InstantiateContainer(objCommand.Response.SelectSingleNode("Reply/Roles"));
                return new Tuple<IObjectDictionary, IObjectDictionary, string> (objUsers, objRoles, "");
            }
            catch (Exception ex)
            {
                // The inner exception's message is preferred when there is one, otherwise the
                // outer message is used, so callers get the more specific text.
                return new Tuple<IObjectDictionary, IObjectDictionary, string>(null, null, ex.InnerException?.Message ?? ex.Message);
            }
        }

        /// <summary>
        /// Ends a workflow by sending its OBID and the comments to the TerminateWorkflow request; a
        /// reported failure is thrown as an exception.
        /// </summary>
        public static void TerminateWorkflow(IObject workflowItem, string comments)
        {
            ServerRequest objCommand = new ServerRequest(workflowItem.SPFSession, "TerminateWorkflow");
            // The workflow is identified by its OBID as a plain query element, not by its object
            // node as most other requests here do.
            objCommand.AddQueryElement("OBID", workflowItem.OBID);
            objCommand.AddQueryElement("Comments", comments);
            objCommand.Execute();
            if (objCommand.HasFailures())
            {
                throw objCommand.GetFailureException();
            }
        }

        /// <summary>
        /// True only when the step is claimed, has original step recipients, and the first original
        /// recipient's SPFRecipientRole end-2 object has class SPFRole. UnclaimStep restores roles
        /// from these same original recipients.
        /// </summary>
        public static bool StepCanBeUnClaimed(IObject pobjWFStep)
        {
            if ((pobjWFStep.Interfaces["ISPFObjectWorkflowStep"].Properties["SPFStepClaimedInd"] != null)  )
            { 
                // A step that is not claimed skips the checks below and falls through to false.
                if (pobjWFStep.Interfaces["ISPFObjectWorkflowStep"].Properties["SPFStepClaimedInd"].ToBoolean())
                    if (pobjWFStep.GetEnd1Relationships().GetRels("SPFOriginalWFStepStepRecipient").Count > 0)
                    {
                        // Only the first original recipient is inspected; the break at the end of
                        // the loop body ends the loop whatever that recipient holds.
                        IObjectEnumerator objOrgStepRecipients = pobjWFStep.GetEnd1Relationships().GetRels("SPFOriginalWFStepStepRecipient").GetEnd2s().GetEnumerator();
                        while (objOrgStepRecipients.MoveNext())
                        {
                            IObject objStepRecip = objOrgStepRecipients.Value.GetEnd1Relationships().GetRel("SPFRecipientRole").GetEnd2();
                            if ((objStepRecip != null) && (objStepRecip.ClassDefinitionUID == "SPFRole"))
                            {
                                return true;
                            }

                            // Assume there is only 1 step recipient, so if its not
                            // a role, then exit, don't look at the rest....
                            break;
                        }
                    }
            }

            return false;
        }

        /// <summary>
        /// Reverses a claim on the client side. For the step's first recipient it deletes the
        /// current user and role relationships, rebuilds role relationships from the original
        /// recipients, clears the claimed indicator, and commits all of it together. Errors are
        /// logged and rethrown.
        /// </summary>
        public static void UnclaimStep(IObject pobjWFStep)
        {
            try
            {
                SPFSession objClientSession = pobjWFStep.SPFSession;
                // Every delete, create and property change below is queued in this one container,
                // so the single Commit at the end sends them together.
                ContainerObjectDictionary objColl = new ContainerObjectDictionary(ref objClientSession);

                // We will be obtaining 1 and only 1 recipient (assuming a single role is assigned to the step.
                // Get related recipients in both assigned and originated step, but only interested in 
                // Originated roles.
                IObjectEnumerator objStepRecipients = pobjWFStep.GetEnd1Relationships().GetRels("SPFWorkflowStepStepRecipient").GetEnd2s().GetEnumerator();
                // The loop body runs at most once because of the break at its end, so only the
                // first current recipient is changed.
                while (objStepRecipients.MoveNext())
                {
                    IObject objCurStepRecip = objStepRecipients.Value;

                    // Remove these user relationships
                    IObjectEnumerator objRelUsers = objStepRecipients.Value.GetEnd1Relationships().GetRels("SPFRecipientUser").GetEnumerator();
                    while (objRelUsers.MoveNext())
                    {
                        // Relationships are not removed at once; a delete instruction with the
                        // reason "Terminated" is queued in the container for the commit.
                        objColl.CreateDeleteInstruction((IRel)objRelUsers.Value.Interfaces["IRel"], "Terminated");
                    }

                    // Remove these role relationships
                    IObjectEnumerator objRelRoles = objStepRecipients.Value.GetEnd1Relationships().GetRels("SPFRecipientRole").GetEnumerator();
                    while (objRelRoles.MoveNext())
                    {
                        objColl.CreateDeleteInstruction((IRel)objRelRoles.Value.Interfaces["IRel"], "Terminated");
                    }

                    // Re-Set the step recipient relationship (from processing to rteceipient)
                    IObjectEnumerator objOrgStepRecipients = pobjWFStep.GetEnd1Relationships().GetRels("SPFOriginalWFStepStepRecipient").GetEnd2s().GetEnumerator();
                    // Roles are copied from every original recipient, but only those of class
                    // SPFRole are linked back to the current recipient.
                    while (objOrgStepRecipients.MoveNext())
                    {
                        IObjectEnumerator objCurRoles = objOrgStepRecipients.Value.GetEnd1Relationships().GetRels("SPFRecipientRole").GetEnd2s().GetEnumerator();
                        while (objCurRoles.MoveNext())
                        {
                            if (objCurRoles.Value.ClassDefinitionUID == "SPFRole")
                            {
                                // The new SPFRecipientRole relationship is created in the shared
                                // container, pointing from the current recipient to the original
                                // role.
                                objColl.CreateRel("SPFRecipientRole", objCurStepRecip, objCurRoles.Value);
                            }
                        }
                    }

                    break; // We are only interested in the first (so far, and should always be the last) step recipient
                }

                // reset step indicator
                IObject objStepToReset = objClientSession.GetObjectByUIDAndDomain(pobjWFStep.UID, "ADMIN");
                // The step is re-read by UID in the ADMIN domain, and the claimed indicator is set
                // on that copy as the text "False".
                objStepToReset.Interfaces["ISPFObjectWorkflowStep"].Properties["SPFStepClaimedInd"].SetValue("False");

                // The re-read step must be added to the container so its changed property is part
                // of the commit.
                objColl.Add(objStepToReset);

                // Commit the changes 
                objColl.Commit();
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                throw ex;
            }

        }


        /// <summary>
        /// Returns the revision display value for the two known classes, each read from its own
        /// interface and property name. Any other class, a null object or a missing property gives
        /// "".
        /// </summary>
        public static string GetObjectRevision(IObject pobjIObject)
        {
            string strRevision = "";
            if (pobjIObject != null)
            {
                // The class definition UID picks which interface and property hold the revision;
                // this method does not recognise any other class.
                switch (pobjIObject.ClassDefinitionUID)
                {
                    case "RENVATECInspectionPlan":
                        if (pobjIObject.Interfaces["IMMSInspectionPlan"].Properties["RENVATECInspectionPlanRevision"] != null)
                        {
                            strRevision = pobjIObject.Interfaces["IMMSInspectionPlan"].Properties["RENVATECInspectionPlanRevision"].DisplayValue;
                        }
                        break;
                    case "RENVATECProgram":
                        if (pobjIObject.Interfaces["IMMSProgram"].Properties["RENVATECProgramRevision"] != null)
                        {
                            strRevision = pobjIObject.Interfaces["IMMSProgram"].Properties["RENVATECProgramRevision"].DisplayValue;
                        }
                        break;
                }
            }
            return strRevision;
        }

        /// <summary>
        /// Same pattern as GetObjectRevision, but with the version properties. Inspection plans
        /// read RENVATECPlannerRevision. Unknown classes, a null object or a missing property give
        /// "".
        /// </summary>
        public static string GetObjectVersion(IObject pobjIObject)
        {
            string strVersion = "";
            if (pobjIObject != null)
            {
                switch (pobjIObject.ClassDefinitionUID)
                {
                    case "RENVATECInspectionPlan":
                        if (pobjIObject.Interfaces["IMMSInspectionPlan"].Properties["RENVATECPlannerRevision"] != null)
                        {
                            strVersion = pobjIObject.Interfaces["IMMSInspectionPlan"].Properties["RENVATECPlannerRevision"].DisplayValue;
                        }
                        break;
                    case "RENVATECProgram":
                        if (pobjIObject.Interfaces["IMMSProgram"].Properties["RENVATECProgramVersion"] != null)
                        {
                            strVersion = pobjIObject.Interfaces["IMMSProgram"].Properties["RENVATECProgramVersion"].DisplayValue;
                        }
                        break;
                }
            }
            return strVersion;
        }

        /// <summary>
        /// Maps a structured object's class to the interface name used for workflow lookups; all
        /// three design document classes share one interface. Unknown classes give null, not an
        /// empty string, so callers must check before use.
        /// </summary>
        public static string GetInterfaceDef(StructuredObject mobjStructuredObj)
        {
            string interfaceDef = null;

            // The structured object must not be null, because its IObject is read without a check.
            switch (mobjStructuredObj.IObject.ClassDefinitionUID)
            {
                case "SPFDesignDocMaster":
                case "SPFDesignDocRevision":
                case "SPFDesignDocVersion":
                    interfaceDef = "IMMSExternalProductRevision";
                    break;

                case "RENVATECProgram":
                    interfaceDef = "IMMSProgram";
                    break;

                case "RENVATECInspectionPlan":
                    interfaceDef = "IMMSInspectionPlan";
                    break;

                case "RENVATECMachine":
                    interfaceDef = "IMMSMachine";
                    break;
            }
            return interfaceDef;
        }

        /// <summary>
        /// Walks the SPFItemWorkflow relationship backwards from a workflow to the items it is
        /// attached to, and returns the first one that carries ISPFWorkflowItem. A null object, an
        /// object that is not a workflow, or no matching item gives null.
        /// </summary>
        public static IObject GetWorkflowItemForWorkflow(IObject pobjWFObject)
        {
            if (pobjWFObject != null)
            {
                if (pobjWFObject.Interfaces.Contains("ISPFObjectWorkflow"))
                {
                    // The workflow sits at end 2 of SPFItemWorkflow, so end-2 relationships are
                    // read and their end-1 objects enumerated.
                    IObjectEnumerator objItemWorkflowEnumerator = pobjWFObject.GetEnd2Relationships().GetRels("SPFItemWorkflow").GetEnd1s().GetEnumerator();
                    while (objItemWorkflowEnumerator.MoveNext())
                    {
                        if (objItemWorkflowEnumerator.Value.Interfaces.Contains("ISPFWorkflowItem"))
                        {
                            return objItemWorkflowEnumerator.Value;
                        }
                    }
                }
            }
            return null;
        }


        /// <summary>
        /// The created objects are gathered in a local container, which is committed at the end.
        /// </summary>
        public static void UpdateWorkflowStepReceipients2(IObject pobjWFStep, List<IObject> objNewParticipants)
        {
            // Replaces a step's recipients and commits at once. Existing recipients are marked
            // invalid, then one new recipient object is created per participant and linked to the
            // step, to the RFR_W object from the ADMIN domain, and to the user or role. The
            // participant list must not be null.
            SPFSession objClientSession = pobjWFStep.SPFSession;
            ContainerObjectDictionary objUpdateResults = new ContainerObjectDictionary(ref objClientSession);
            ObjectDictionary pobjNewParticipants = new ObjectDictionary(ref objClientSession);

            //parameter transformation
            objNewParticipants.ForEach(p => pobjNewParticipants.Add(p));

            // The enumerator yields the SPFWorkflowStepStepRecipient relationship objects; their
            // end 2 is the recipient itself.
            IObjectEnumerator objStepRecipients = pobjWFStep.GetEnd1Relationships().GetRels("SPFWorkflowStepStepRecipient", ExpandRelationSource.Dest).GetEnumerator();
            while (objStepRecipients.MoveNext())
            {
                IObject objWFStepRecipient = ((IRel)objStepRecipients.Value.Interfaces["IRel"]).GetEnd2();
                //Delete the existing recipient objects, only if they are going to be replaced with new values
                if (objStepRecipients.Value.Status != ObjectStatus.Add)
                {
                    // Relationships still in Add status are left as they are. For every other one,
                    // the relationship, the recipient's RFR and participant relationships when
                    // present, and the recipient object are marked invalid.
                    objStepRecipients.Value.InValidate();
                    if (objWFStepRecipient.GetEnd1Relationships().GetRel("SPFRecipientRFR", ExpandRelationSource.Dest) != null)
                    {
                        objWFStepRecipient.GetEnd1Relationships().GetRel("SPFRecipientRFR", ExpandRelationSource.Dest).IObject.InValidate();
                    }
                    if (objWFStepRecipient.GetEnd1Relationships().GetRel("SPFRecipientParticipant", ExpandRelationSource.Dest) != null)
                    {
                        objWFStepRecipient.GetEnd1Relationships().GetRel("SPFRecipientParticipant", ExpandRelationSource.Dest).IObject.InValidate();
                    }
                    objWFStepRecipient.InValidate();
                }
            }
            //Create new recipient objects
            if (pobjNewParticipants != null)
            {
                IObjectEnumerator objNewParticipantsEnum = pobjNewParticipants.GetEnumerator();

                while (objNewParticipantsEnum.MoveNext())
                {
                    IObject objNewParticipant = objNewParticipantsEnum.Value;
                    // Each new recipient is named after its participant plus "_W"; for example
                    // participant R1 gives recipient "R1_W".
                    IObject objNewStepRecipient = objUpdateResults.CreateObject("SPFWorkflowStepRecipient", objNewParticipant.Name + "_W", "");
                    objNewStepRecipient.Interfaces["ISPFWorkflowStepRecipient"].Properties["SPFWFSRActionInBox"].SetValue(true);
                    objNewStepRecipient.Interfaces["ISPFRecipient"].Properties["SPFRecipientFormat"].SetValue("");
                    
                    objUpdateResults.CreateRel("SPFWorkflowStepStepRecipient", pobjWFStep, objNewStepRecipient);

                    // The RFR_W object is fetched again for every participant;
                    // UpdateWorkflowStepReceipients fetches it once and reuses it.
                    IObject objCurStepRecipientRFR = objClientSession.GetObjectByUIDAndDomain("RFR_W", "ADMIN");
                    objUpdateResults.CreateRel("SPFRecipientRFR", objNewStepRecipient, objCurStepRecipientRFR);

                    // Participants with the ISPFUser interface get a user link; every other
                    // participant is treated as a role.
                    if (objNewParticipant.Interfaces.Contains("ISPFUser"))
                    {
                        objUpdateResults.CreateRel("SPFRecipientUser", objNewStepRecipient, objNewParticipant);
                    }
                    else //its a role
                    {
                        objUpdateResults.CreateRel("SPFRecipientRole", objNewStepRecipient, objNewParticipant);
                    }
                }
                // The commit runs after all participants are processed, so an error on one
                // participant stops the whole commit.
                objUpdateResults.Commit();
            }
        }

        /// <summary>
        /// Same recipient replacement as UpdateWorkflowStepReceipients2, but the changes are queued
        /// in a container the caller supplies and nothing is committed; the caller must commit.
        /// Passing a null container makes the method create one and hand it back through ref.
        /// </summary>
        public static void UpdateWorkflowStepReceipients(ref ContainerObjectDictionary pobjUpdateResults, IObject pobjWFStep, List<IObject> objNewParticipants)
        {
            SPFSession objClientSession = pobjWFStep.SPFSession;
            // Creating the container here and writing it back through the ref parameter lets the
            // first of several calls start the container and later calls add to it.
            if (pobjUpdateResults == null)
            {
                pobjUpdateResults = new ContainerObjectDictionary(ref objClientSession);
            }

            //Iterate the existing recipient objects
            IObjectEnumerator objStepRecipients = pobjWFStep.GetEnd1Relationships().GetRels("SPFWorkflowStepStepRecipient", ExpandRelationSource.Dest).GetEnumerator();
            // InvalidateReceipient skips relationships still in Add status, so recipients created
            // earlier in the same container are left alone.
            while (objStepRecipients.MoveNext())
            {
                InvalidateReceipient(objStepRecipients.Value);
            }

            //parameter transformation
            ObjectDictionary pobjNewParticipants = new ObjectDictionary(ref objClientSession);
            objNewParticipants.ForEach(p => pobjNewParticipants.Add(p));

            if (pobjNewParticipants != null)
            {
                IObject objCurStepRecipientRFR = null;
                IObjectEnumerator objNewParticipantsEnum = pobjNewParticipants.GetEnumerator();

                while (objNewParticipantsEnum.MoveNext())
                {
                    IObject objNewParticipant = objNewParticipantsEnum.Value;
                    IObject objNewStepRecipient = pobjUpdateResults.CreateObject("SPFWorkflowStepRecipient", objNewParticipant.Name + "_W", "");
                    objNewStepRecipient.Interfaces["ISPFWorkflowStepRecipient"].Properties["SPFWFSRActionInBox"].SetValue(true);
                    objNewStepRecipient.Interfaces["ISPFRecipient"].Properties["SPFRecipientFormat"].SetValue("");
                    pobjUpdateResults.CreateRel("SPFWorkflowStepStepRecipient", pobjWFStep, objNewStepRecipient);

                    // The RFR_W object is fetched on the first participant only and reused for the
                    // rest, so an empty list never looks it up.
                    if (objCurStepRecipientRFR == null)
                    {
                        objCurStepRecipientRFR = objClientSession.GetObjectByUIDAndDomain("RFR_W", "ADMIN");
                    }

                    pobjUpdateResults.CreateRel("SPFRecipientRFR", objNewStepRecipient, objCurStepRecipientRFR); 

                    // Participants that are neither a user nor a role still get a recipient object
                    // and an RFR link, but no user or role relationship.
                    if (objNewParticipant.Interfaces.Contains("ISPFUser"))
                    {
                        pobjUpdateResults.CreateRel("SPFRecipientUser", objNewStepRecipient, objNewParticipant);
                    }
                    else if (objNewParticipant.Interfaces.Contains("ISPFRole"))
                    {
                        pobjUpdateResults.CreateRel("SPFRecipientRole", objNewStepRecipient, objNewParticipant);
                    }
                }
            }
        }

        /// <summary>
        /// Collects a workflow and the relationships and objects around it into one dictionary: the
        /// reassign participant, first step, issue step, and for each step its definition, success
        /// and failure links, checklist, recipients and matrices with their conditions. Objects in
        /// Add status are then set to Default before the dictionary is returned.
        /// </summary>
        public static IObjectDictionary GetClientModifiedWorkflow(IObject pobjWflow)
        {
            SPFSession spfSession = pobjWflow.SPFSession;
            ObjectDictionary pobjAllObjects = new ObjectDictionary(ref spfSession);

            //Add the Workflow
            pobjAllObjects.Add(pobjWflow);

            // The reassign link is gathered first; a user or role reassign relationship is changed
            // to the participant definition before it is added.
            GetSPFWorkflowReassignToParticipant(pobjAllObjects, pobjWflow);

            // Mostly relationship objects (the IObject of each GetRel result) are gathered rather
            // than only their end objects, so the dictionary carries the links themselves.
            if (pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowXmtlIssueStep", ExpandRelationSource.Dest) != null)
            {
                pobjAllObjects.Add(pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowXmtlIssueStep", ExpandRelationSource.Dest).IObject);
            }

            //Add the FirstStep
            pobjAllObjects.Add(pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowFirstStep", ExpandRelationSource.Dest).IObject);


            //Add the XmtlIssueStep
            if (pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowXmtlIssueStep", ExpandRelationSource.Dest) != null)
            {
                pobjAllObjects.Add(pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowXmtlIssueStep", ExpandRelationSource.Dest).IObject);
            }

            // Each SPFWorkflowWorkflowStep relationship is enumerated, and its end 2 is the step
            // whose links are collected below.
            IObjectEnumerator objSteps = pobjWflow.GetEnd1Relationships().GetRels("SPFWorkflowWorkflowStep", ExpandRelationSource.Dest).GetEnumerator();

            while (objSteps.MoveNext())
            {
                //Add the Step relationship
                pobjAllObjects.Add(objSteps.Value);

                //Add the Step
                IObject objStep = ((IRel)objSteps.Value.Interfaces["IRel"]).GetEnd2();

                //Add the StepDef
                pobjAllObjects.Add(objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepStepDef", ExpandRelationSource.Dest).IObject);

                if (objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepFailureStep", ExpandRelationSource.Dest) != null)
                {
                    //Add the Step Failure Step
                    pobjAllObjects.Add(objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepFailureStep", ExpandRelationSource.Dest).IObject);
                }

                if (objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepFailureStatus", ExpandRelationSource.Dest) != null)
                {
                    //Add the Step Failure Status
                    pobjAllObjects.Add(objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepFailureStatus", ExpandRelationSource.Dest).IObject);
                }

                //Add the Step Success Step
                pobjAllObjects.AddRange(objStep.GetEnd1Relationships().GetRels("SPFWorkflowStepSuccessStep", ExpandRelationSource.Dest));

                if (objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepSuccessStatus", ExpandRelationSource.Dest) != null)
                {
                    //Add the Step Success Status
                    pobjAllObjects.Add(objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepSuccessStatus", ExpandRelationSource.Dest).IObject);
                }

                if (objStep.GetEnd1Relationships().GetRel("SPFTemplateWorkflowStepWorkflowStepChkLst", ExpandRelationSource.Dest) != null)
                {
                    //Add the Step Checklist
                    pobjAllObjects.Add(objStep.GetEnd1Relationships().GetRel("SPFTemplateWorkflowStepWorkflowStepChkLst", ExpandRelationSource.Dest).IObject);
                }

                //Add the step
                pobjAllObjects.Add(objStep);

                //Add the recipient relationship
                IObjectEnumerator objRecipients = objStep.GetEnd1Relationships().GetRels("SPFWorkflowStepStepRecipient", ExpandRelationSource.Dest).GetEnumerator();

                while (objRecipients.MoveNext())
                {
                    // AddReceipient adds the recipient relationship, the recipient, its RFR, and
                    // one of its participant, user or role relationships.
                    AddReceipient(pobjAllObjects, objRecipients.Value);
                }

                IObjectEnumerator objMatrix = objStep.GetEnd1Relationships().GetRels("SPFWorkflowStepMatrix", ExpandRelationSource.Dest).GetEnumerator();

                while (objMatrix.MoveNext())
                {
                    IObject objTemp = objMatrix.Value;

                    //Add the matrix
                    pobjAllObjects.Add(objTemp);

                    //Add the matrix conditions
                    IObjectEnumerator objMatrixConditions = objTemp.GetEnd1Relationships().GetRels("SPFWorkflowStepMatrixCondition", ExpandRelationSource.Dest).GetEnumerator();

                    while (objMatrixConditions.MoveNext())
                    {
                        //Add the matrix condition
                        pobjAllObjects.Add(objMatrixConditions.Value);
                    }
                }
            }

            // The status reset runs after everything is gathered, so it covers every object added
            // above, including the workflow.
            IObjectEnumerator objModified = pobjAllObjects.GetEnumerator();

            while (objModified.MoveNext())
            {
                //If the workflow is in the add status, then change it to the default status.  This only applies
                //to configuration changes as they are persistent objects.
                if (objModified.Value.Status == ObjectStatus.Add)
                {
                    // Add status changes to Default only; objects already in any other status keep
                    // it.
                    objModified.Value.Status = ObjectStatus.Default;
                }
            }

            return pobjAllObjects;
        }


        /// <summary>
        /// Same gathering as GetClientModifiedWorkflow with two differences: the reassign
        /// relationship is added only when it is already of the participant kind, with no user or
        /// role conversion, and recipients are collected inline.
        /// </summary>
        public static IObjectDictionary GetClientModifiedWorkflow2(IObject pobjWflow)
        {
            SPFSession spfSession = pobjWflow.SPFSession;
            ObjectDictionary pobjAllObjects = new ObjectDictionary(ref spfSession);

            //Add the Workflow
            pobjAllObjects.Add(pobjWflow);

            // Only an existing participant-kind reassign relationship is added; user and role
            // reassign relationships are not converted here.
            if (pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowReassignToParticipant", ExpandRelationSource.Dest) != null)
            {
                //Add the workflow re-assign to participant
                pobjAllObjects.Add(pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowReassignToParticipant", ExpandRelationSource.Dest).IObject);
            }

            //Add the XmtlIssueStep
            if (pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowXmtlIssueStep", ExpandRelationSource.Dest) != null)
            {
                pobjAllObjects.Add(pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowXmtlIssueStep", ExpandRelationSource.Dest).IObject);
            }

            //Add the FirstStep
            pobjAllObjects.Add(pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowFirstStep", ExpandRelationSource.Dest).IObject);

            //Add the XmtlIssueStep
            if (pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowXmtlIssueStep", ExpandRelationSource.Dest) != null)
            {
                pobjAllObjects.Add(pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowXmtlIssueStep", ExpandRelationSource.Dest).IObject);
            }

            if (pobjWflow.GetEnd1Relationships().GetRel("SPFWorklowReassignToParticipant", ExpandRelationSource.Dest) != null)
            {
                //Add the workflow re-assign to participant
                pobjAllObjects.Add(pobjWflow.GetEnd1Relationships().GetRel("SPFWorklowReassignToParticipant", ExpandRelationSource.Dest).IObject);
            }

            IObjectEnumerator objSteps = pobjWflow.GetEnd1Relationships().GetRels("SPFWorkflowWorkflowStep", ExpandRelationSource.Dest).GetEnumerator();

            while (objSteps.MoveNext())
            {
                //Add the Step relationship
                pobjAllObjects.Add(objSteps.Value);

                //Add the Step
                IObject objStep = ((IRel)objSteps.Value.Interfaces["IRel"]).GetEnd2();

                //Add the StepDef
                pobjAllObjects.Add(objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepStepDef", ExpandRelationSource.Dest).IObject);

                if (objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepFailureStep", ExpandRelationSource.Dest) != null)
                {
                    //Add the Step Failure Step
                    pobjAllObjects.Add(objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepFailureStep", ExpandRelationSource.Dest).IObject);
                }

                if (objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepFailureStatus", ExpandRelationSource.Dest) != null)
                {
                    //Add the Step Failure Status
                    pobjAllObjects.Add(objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepFailureStatus", ExpandRelationSource.Dest).IObject);
                }

                //Add the Step Success Step
                pobjAllObjects.AddRange(objStep.GetEnd1Relationships().GetRels("SPFWorkflowStepSuccessStep", ExpandRelationSource.Dest));

                if (objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepSuccessStatus", ExpandRelationSource.Dest) != null)
                {
                    //Add the Step Success Status
                    pobjAllObjects.Add(objStep.GetEnd1Relationships().GetRel("SPFWorkflowStepSuccessStatus", ExpandRelationSource.Dest).IObject);
                }

                if (objStep.GetEnd1Relationships().GetRel("SPFTemplateWorkflowStepWorkflowStepChkLst", ExpandRelationSource.Dest) != null)
                {
                    //Add the Step Checklist
                    pobjAllObjects.Add(objStep.GetEnd1Relationships().GetRel("SPFTemplateWorkflowStepWorkflowStepChkLst", ExpandRelationSource.Dest).IObject);
                }

                //Add the step
                pobjAllObjects.Add(objStep);

                //Add the recipient relationship
                IObjectEnumerator objRelationships = objStep.GetEnd1Relationships().GetRels("SPFWorkflowStepStepRecipient", ExpandRelationSource.Dest).GetEnumerator();

                // For each recipient relationship this adds the relationship, its recipient, and
                // the recipient's RFR and participant relationships when present; user and role
                // relationships are not added here.
                while (objRelationships.MoveNext())
                {
                    //Add the recipient relationship
                    pobjAllObjects.Add(objRelationships.Value);

                    IObject objRecipient = ((IRel)objRelationships.Value.Interfaces["IRel"]).GetEnd2();

                    //Add the recipient
                    pobjAllObjects.Add(objRecipient);

                    //Add the RFR
                    if (objRecipient.GetEnd1Relationships().GetRel("SPFRecipientRFR", ExpandRelationSource.Dest) != null)
                    {
                        // The RFR is checked for null here, while AddReceipient in the other
                        // version expects it to be present.
                        pobjAllObjects.Add(objRecipient.GetEnd1Relationships().GetRel("SPFRecipientRFR", ExpandRelationSource.Dest).IObject);
                    }

                    if (objRecipient.GetEnd1Relationships().GetRel("SPFRecipientParticipant", ExpandRelationSource.Dest) != null)
                    {
                        //Add the participant
                        pobjAllObjects.Add(objRecipient.GetEnd1Relationships().GetRel("SPFRecipientParticipant", ExpandRelationSource.Dest).IObject);
                    }
                }

                IObjectEnumerator objMatrix = objStep.GetEnd1Relationships().GetRels("SPFWorkflowStepMatrix", ExpandRelationSource.Dest).GetEnumerator();

                while (objMatrix.MoveNext())
                {
                    IObject objTemp = objMatrix.Value;

                    //Add the matrix
                    pobjAllObjects.Add(objTemp);

                    //Add the matrix conditions
                    IObjectEnumerator objMatrixConditions = objTemp.GetEnd1Relationships().GetRels("SPFWorkflowStepMatrixCondition", ExpandRelationSource.Dest).GetEnumerator();

                    while (objMatrixConditions.MoveNext())
                    {
                        //Add the matrix condition
                        pobjAllObjects.Add(objMatrixConditions.Value);
                    }
                }
            }

            IObjectEnumerator objModified = pobjAllObjects.GetEnumerator();

            while (objModified.MoveNext())
            {
                //If the workflow is in the add status, then change it to the default status.  This only applies
                //to configuration changes as they are persistent objects.
                if (objModified.Value.Status == ObjectStatus.Add)
                {
                    objModified.Value.Status = ObjectStatus.Default;
                }
            }

            return pobjAllObjects;
        }

        /// <summary>
        /// Takes a step-recipient relationship and marks invalid the relationship, the recipient's
        /// RFR relationship, the first of its participant, user or role relationships found, and
        /// the recipient object.
        /// </summary>
        private static void InvalidateReceipient(IObject pobjReceipient)
        {
            IObject pobjStepRecipient = ((IRel)pobjReceipient.Interfaces["IRel"]).GetEnd2();
           
            // Relationships in Add status are skipped, so recipients created earlier in the same
            // container are not cancelled.
            if (pobjReceipient.Status != ObjectStatus.Add)
            {
                pobjReceipient.InValidate();
                // The RFR relationship is used without a null check, so every existing recipient
                // is expected to have one.
                pobjStepRecipient.GetEnd1Relationships().GetRel("SPFRecipientRFR", ExpandRelationSource.Dest).IObject.InValidate();

                // Participant, user and role are tried in that order, and only the first one found
                // is invalidated.
                if (pobjStepRecipient.GetEnd1Relationships().GetRel("SPFRecipientParticipant", ExpandRelationSource.Dest) != null)
                { 
                    pobjStepRecipient.GetEnd1Relationships().GetRel("SPFRecipientParticipant", ExpandRelationSource.Dest).IObject.InValidate();
                }
                else if (pobjStepRecipient.GetEnd1Relationships().GetRel("SPFRecipientUser", ExpandRelationSource.Dest) != null)
                { 
                    pobjStepRecipient.GetEnd1Relationships().GetRel("SPFRecipientUser", ExpandRelationSource.Dest).IObject.InValidate();
                }
                else if (pobjStepRecipient.GetEnd1Relationships().GetRel("SPFRecipientRole", ExpandRelationSource.Dest) != null)
                { 
                    pobjStepRecipient.GetEnd1Relationships().GetRel("SPFRecipientRole", ExpandRelationSource.Dest).IObject.InValidate();
                }

                pobjStepRecipient.InValidate();
            }
        }

        /// <summary>
        /// Adds one recipient's objects to the dictionary: the step-recipient relationship, the
        /// recipient, its RFR relationship, and the first of its participant, user or role
        /// relationships found. The RFR relationship must exist.
        /// </summary>
        private static void AddReceipient(IObjectDictionary pobjAllObjects, IObject pobjReceip)
        {
            pobjAllObjects.Add(pobjReceip);

            IObject objRecipient = ((IRel)pobjReceip.Interfaces["IRel"]).GetEnd2();
            pobjAllObjects.Add(objRecipient);
            // The RFR relationship is dereferenced without a check, unlike
            // GetClientModifiedWorkflow2.
            pobjAllObjects.Add(objRecipient.GetEnd1Relationships().GetRel("SPFRecipientRFR", ExpandRelationSource.Dest).IObject);

            if (objRecipient.GetEnd1Relationships().GetRel("SPFRecipientParticipant", ExpandRelationSource.Dest) != null)
            {
                pobjAllObjects.Add(objRecipient.GetEnd1Relationships().GetRel("SPFRecipientParticipant", ExpandRelationSource.Dest).IObject);
            }
            else if (objRecipient.GetEnd1Relationships().GetRel("SPFRecipientUser", ExpandRelationSource.Dest) != null)
            {
                pobjAllObjects.Add(objRecipient.GetEnd1Relationships().GetRel("SPFRecipientUser", ExpandRelationSource.Dest).IObject);
            }
            else if (objRecipient.GetEnd1Relationships().GetRel("SPFRecipientRole", ExpandRelationSource.Dest) != null)
            {
                pobjAllObjects.Add(objRecipient.GetEnd1Relationships().GetRel("SPFRecipientRole", ExpandRelationSource.Dest).IObject);
            }
        }

        /// <summary>
        /// Adds at most one reassign relationship, with priority participant, then user, then role.
        /// A user or role relationship is changed in place to the participant definition before it
        /// is added.
        /// </summary>
        private static void GetSPFWorkflowReassignToParticipant(IObjectDictionary pobjAllObjects, IObject pobjWflow)
        {
            // An existing participant relationship wins, and any user or role reassign
            // relationship is left as it is.
            if (pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowReassignToParticipant", ExpandRelationSource.Dest) != null)
            {
                //Workflow already has reassign participant.
                pobjAllObjects.Add(pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowReassignToParticipant", ExpandRelationSource.Dest).IObject);
            }
            else
                if (pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowReassignToUser", ExpandRelationSource.Dest) != null)
            {
                //Workflow has a reassign to user, it needs to be converted into reassign to participant. 
                IObject convertUserTOParticipant = pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowReassignToUser", ExpandRelationSource.Dest).IObject;
                //Now convert object from SPFWorkflowReassignToUser realtion to SPFWorkflowReassignToParticipant relation.
                ((IRel)convertUserTOParticipant.Interfaces["IRel"]).DefUID = "SPFWorkflowReassignToParticipant";
                
                // The change to DefUID alters the existing relationship object, not a copy, so the
                // workflow itself now holds it as a participant relationship.
                pobjAllObjects.Add(convertUserTOParticipant);
            }
            else
            if (pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowReassignToRole", ExpandRelationSource.Dest) != null)
            {
                //Workflow has a reassign to role, it needs to be converted into reassign to participant. 
                IObject convertUserTOParticipant = pobjWflow.GetEnd1Relationships().GetRel("SPFWorkflowReassignToRole", ExpandRelationSource.Dest).IObject;
                //Now convert object from SPFWorkflowReassignToRole realtion to SPFWorkflowReassignToParticipant relation.
                ((IRel)convertUserTOParticipant.Interfaces["IRel"]).DefUID = "SPFWorkflowReassignToParticipant";
                
                pobjAllObjects.Add(convertUserTOParticipant);
            }
        }

        /// <summary>
        /// True only when the object carries ISPFWorkflowItem and its SPFActiveWorkflowCount is
        /// above zero. For example a count of 2 gives true, while 0, a missing property or a null
        /// object gives false.
        /// </summary>
        public static bool IsObjectInWorkflow(IObject pobjIObject)
        {
            if (pobjIObject != null)
            {
                // Check if we have the workflow interfaces on the object
                if (pobjIObject.Interfaces.Contains("ISPFWorkflowItem"))
                {
                    // Get the property value for SPFActiveWorkflowCount property
                    Property objProp = pobjIObject.Interfaces["ISPFWorkflowItem"].Properties["SPFActiveWorkflowCount"];
                    // The null check runs first, so ToInteger is never called on a missing
                    // property.
                    return objProp != null && objProp.ToInteger() > 0;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns the first end-2 object of the step's EDG_RENVATECStepApplicationEdge, or null
        /// when the object is null, is not a workflow step, or has no such edge.
        /// </summary>
        public static IObject GetWorkflowStepApplication(IObject pobjWFStep)
        {
            if (pobjWFStep != null && pobjWFStep.Interfaces.Contains("ISPFWorkflowStep"))
            {
                IObjectEnumerator objStepAppEnumerator = pobjWFStep.GetEnd1Relationships().GetRels("EDG_RENVATECStepApplicationEdge").GetEnd2s().GetEnumerator();

                // The return inside the loop means only the first enumerated application is ever
                // read.
                while (objStepAppEnumerator.MoveNext())
                {
                    // Only 1 step application exists per step
                    return objStepAppEnumerator.Value;
                }
            }
            return null;
        }

        #region Variables
        private static readonly NLog.Logger Logger = NLog.LogManager.GetCurrentClassLogger();
        #endregion Variables
    }
}
