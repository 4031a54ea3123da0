/*
 * Exposes workflow operations as HTTP GET actions on the Breeze Web API controller, each
 * forwarding to the data service with entry and exit logging around the call. Each action builds
 * its log prefix from its declaring type and method name. Lookup actions log and then rethrow
 * failures, and those returning collections pass them through AsQueryable. The two write actions,
 * attaching a workflow and saving checklist items, catch failures and report them in a
 * BreezeQueryResult. Two actions reshape data first: step checklist items gain MIME types derived
 * from their allowed extensions, and the user list is extended with roles written as user entries.
 */
using Breeze.WebApi;
using RENVATEC.Service.Interfaces;
using System;
using System.Linq;
using System.Web.Http;
using RENVATEC.Unity;
using RENVATEC.Spa.Helper;
using RENVATEC.Data;
using System.Collections.Generic;
using RENVATEC.Unity.Attributes;
using RENVATEC.Data.Models;

namespace RENVATEC.Spa.Controllers
{
    /// <summary>
    /// BreezeController
    /// </summary>
    public partial class BreezeController : ApiController
    {
        #region BPM

        /// <summary>
        /// Attaches a workflow template to an object, with step reassignments sent as a JSON array
        /// of "first,second" strings in the query. Failures raised inside the try are logged and
        /// come back as a BreezeQueryResult with IsSuccess false instead of being thrown.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public BreezeQueryResult AttachWorkflowToObject(string objUid, string workflowTemplateUid, string reassignedStepsJson)
        {
            
            // ReflectedType is the class the method was found on; if it were null, the prefix
            // would carry an empty type name rather than failing.
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            // Fills the resource format with the type's full name and this method's name; the same
            // prefix tags the entry and exit log calls.
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            // Created before the try so the catch block can fill in the same instance.
            var result = new BreezeQueryResult();
            try
            {
                // Entry is logged before the JSON is parsed, so a parse failure still has a
                // matching entry in the log.
                logger.LogBreezeAPIEnter(loggerMessageBase);
                // Each array element describes one reassignment as two comma-separated parts.
                var stringSteps = Helper.JsonHelper.ToObject<List<string>>(reassignedStepsJson);
                // Keyed by the first part, with the second as the value; this is the table the
                // data service receives.
                var dictSteps = new Dictionary<string, string>();
                logger.LogBreezeAPIExit(loggerMessageBase);

                foreach (var step in stringSteps)
                {
                    // Parts are not trimmed, so "s1, u1" stores " u1" with its leading space.
                    var intermediateSplit = step.Split(',');
                    // Elements that do not split into exactly two parts are skipped, and a
                    // repeated first part keeps its earliest value:
                    // ["s1,u1","s1,u2","s2","s3,u3,x"] yields only s1 with u1, since "s2" has one
                    // part and "s3,u3,x" has three.
                    if (intermediateSplit.Length == 2 && !dictSteps.ContainsKey(intermediateSplit[0]))
                    {
                        dictSteps.Add(intermediateSplit[0], intermediateSplit[1]);
                    }
                }

                // Called even when no element qualified, in which case the dictionary is empty.
                _renvatecDataService.AttachWorkflowToObject(objUid, workflowTemplateUid, dictSteps);

                // Reached only after the service returned normally; a service exception skips this
                // and lands in the catch.
                result.IsSuccess = true;
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result;
            }
            catch (Exception ex)
            {
                // The full exception object goes to the logger; the client sees only its message,
                // in Message.
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                result.IsSuccess = false;
                result.Message = ex.Message;
                return result;
            }
        }

        /// <summary>
        /// Reports whether the object is in a workflow, as the data service decides. Unlike the
        /// write actions, a failure is logged and rethrown, so the caller gets an error response
        /// instead of a false value.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public bool IsObjectInWorkflow(string objectUid)
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var toReturn = _renvatecDataService.IsObjectInWorkflow(objectUid);
                logger.LogBreezeAPIExit(loggerMessageBase);
                return toReturn;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                // A bare throw keeps the original stack trace of the service exception.
                throw;
            }
        }

        /// <summary>
        /// Returns the LanreFenApplication the data service finds for the given workflow step UID,
        /// with the same log-and-rethrow failure handling.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public LanreFenApplication GetWorkflowStepApplication(string workflowStepUid)
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var toReturn = _renvatecDataService.GetWorkflowStepApplication(workflowStepUid);
                logger.LogBreezeAPIExit(loggerMessageBase);
                return toReturn;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Returns the checklist items of one workflow step, first setting each item's
        /// FileMimeTypes from its semicolon-separated FileUploadExtension.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECWorkflowChecklistItem> GetWorkflowChecklistItems(string workflowStepUid)
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowChecklistItems(workflowStepUid);
                logger.LogBreezeAPIExit(loggerMessageBase);


                foreach (RENVATECWorkflowChecklistItem checklistItem in result)
                {
                    // Items without an extension list keep whatever FileMimeTypes value they
                    // already had.
                    if (string.IsNullOrEmpty(checklistItem.FileUploadExtension))
                    {
                        continue;
                    }

                    // Entries are separated by semicolons, for example ".pdf;.png" gives ".pdf"
                    // and ".png".
                    string[] items = checklistItem.FileUploadExtension.Split(';');
                    string csvMimeTypes = string.Empty;
                    foreach (string item in items)
                    {
                        // GetMimeMapping reads each entry as a file name and maps its extension,
                        // so ".pdf" gives "application/pdf" and ".png" gives "image/png"; an
                        // unrecognized extension yields application/octet-stream, which is
                        // non-empty and so is kept.
                        string mimeType = System.Web.MimeMapping.GetMimeMapping(item);
                        if (!string.IsNullOrEmpty(mimeType))
                        {
                            csvMimeTypes += mimeType + ",";
                        }
                    }

                    // Drops the trailing comma, turning "application/pdf,image/png," into
                    // "application/pdf,image/png"; if nothing was added, FileMimeTypes is left
                    // untouched.
                    if (csvMimeTypes.Length > 0)
                    {
                        checklistItem.FileMimeTypes = csvMimeTypes.Substring(0, csvMimeTypes.Length - 1);
                    }
                }

                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Saves the checklist items of one workflow step, sent as a JSON array of
        /// RENVATECWorkflowChecklistItem objects in the query.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public BreezeQueryResult SaveWorkflowChecklistItems(string checklistItemsJson, string workflowStepUid)
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            var result = new BreezeQueryResult();
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                // Deserialization runs inside the try, so any error it raises ends up in the
                // returned result just like a service error.
                _renvatecDataService.SaveWorkflowChecklistItems(Helper.JsonHelper.ToObject<List<RENVATECWorkflowChecklistItem>>(checklistItemsJson), workflowStepUid);
                result.IsSuccess = true;
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result;
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                result.IsSuccess = false;
                result.Message = ex.Message;
                return result;
            }
        }

        #endregion

        #region  Workflow

        /// <summary>
        /// Lists workflow templates. This and the parameterless lookups after it return the service
        /// collection through AsQueryable so the action type is IQueryable, let a null collection
        /// through as null, and log and then rethrow any exception.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowTemplate> GetWorkflowTemplates()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowTemplates();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists the steps of the template with the given UID. Routes use the action name, so the
        /// lower-case "by" here, unlike in the service method's name, is part of the URL clients
        /// call.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowTemplateStep> GetWorkflowTemplateStepsbyUID(string templateUID)
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowTemplateStepsByUID(templateUID);
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists every workflow step definition; no filter is applied here.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowStepDefinition> GetWorkflowStepDefinitions()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowStepDefinitions();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists all step applications, the unfiltered counterpart of GetWorkflowStepApplication.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowStepApplication> GetWorkflowStepApplications()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowStepApplications();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists the workflow template types returned by the service.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowTemplateType> GetWorkflowTemplateTypes()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowTemplateTypes();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists the workflow step types.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowStepType> GetWorkflowStepTypes()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowStepTypes();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists the template step statuses returned by the service.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowTemplateStepStatus> GetWorkflowTemplateStepStatuses()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowTemplateStepStatuses();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists all workflow checklists without filtering.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowChecklist> GetWorkflowChecklists()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowChecklists();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Shares its action name with the step-scoped overload; Web API tells the two apart by
        /// whether a workflowStepUid argument is supplied. This one returns WorkflowChecklistItem
        /// entries unfiltered and without setting FileMimeTypes.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowChecklistItem> GetWorkflowChecklistItems()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowChecklistItems();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists the workflow step classes.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowStepClass> GetWorkflowStepClasses()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowStepClasses();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists accept steps; GetWorkflowRejectSteps is its reject counterpart with identical
        /// handling.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowAcceptStep> GetWorkflowAcceptSteps()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowAcceptSteps();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowRejectStep> GetWorkflowRejectSteps()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowRejectSteps();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists the workflow email definitions as WorkflowEmailDef entries.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowEmailDef> GetWorkflowEmailDefinitions()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowEmailDefinitions();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists the workflow receipt reasons.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowReceiptReason> GetWorkflowReceiptReasons()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowReceiptReasons();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Lists the workflow recipients.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<WorkflowRecipient> GetWorkflowRecipients()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                var result = _renvatecDataService.GetWorkflowRecipients();
                logger.LogBreezeAPIExit(loggerMessageBase);
                return result?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        /// <summary>
        /// Returns users and roles in one list: the users from the service come first, then each
        /// role appended as a RENVATECUser, so a client cannot tell the two apart by type.
        /// </summary>
        [SessionActionFilter]
        [HttpGet]
        public IQueryable<RENVATECUser> GetWorkflowUsersAndRoles()
        {
            var callingType = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType;
            var loggerMessageBase = string.Format(RENVATECStrings.Properties.Resources.RENVATECLoggerAPIBaseFormat, callingType != null ? callingType.FullName : string.Empty, System.Reflection.MethodInfo.GetCurrentMethod().Name);
            try
            {
                logger.LogBreezeAPIEnter(loggerMessageBase);
                // Roles are appended to the collection GetUsers returned, so the order is users
                // first, then roles in the order the service gives them.
                var users = _renvatecDataService.GetUsers();
                foreach (var role in _renvatecDataService.GetRENVATECRoles())
                {
                    // Only Name and UID come from the role; every other user property keeps its
                    // default.
                    var user = new RENVATECUser();
                    user.Name = role.Name;
                    user.UID = role.UID;
                    users.Add(user);
                }
                logger.LogBreezeAPIExit(loggerMessageBase);
                return users?.AsQueryable();
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                logger.LogBreezeAPIExit(loggerMessageBase);
                throw;
            }
        }

        #endregion
    }
}
