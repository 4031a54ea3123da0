/*
 * These are property bags with no behavior. A template has steps placed by StepOrder, and each
 * step refers to its template, step definition and checklist by UID. Recipients, accept and reject
 * links and checklist items also point to their owners by UID, and nothing here checks that a UID
 * resolves.
 */
namespace RENVATEC.Data.Models
{
    // The workflow template administration data the web client edits, one class per server
    // object kind. UIDs of related objects are held as strings.

    public class WorkflowTemplate
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string TemplateTypeUID { get; set; }
        public bool DisableEmailNotifications { get; set; }
    }

    public class WorkflowTemplateStep
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// TemplateUID ties the step to its WorkflowTemplate, and StepOrder places it among that
        /// template's steps.
        /// </summary>
        public string TemplateUID { get; set; }
        public string StepDefinitionUID { get; set; }
        public string ChecklistUID { get; set; }
        public string AcceptStatusUID { get; set; }
        public string RejectStatusUID { get; set; }
        /// <summary>
        /// Duration and StepOrder are plain ints and default to 0 when unset, so an unset order
        /// reads the same as an order of 0.
        /// </summary>
        public int Duration { get; set; }
        public int StepOrder { get; set; }
    }

    public class WorkflowAcceptStep
    {
        public string UID { get; set; }
        /// <summary>
        /// Two step UIDs link one step to another, and the name is carried beside the UID.
        /// WorkflowRejectStep has the same shape.
        /// </summary>
        public string AcceptStepUID { get; set; }
        public string AcceptStepName { get; set; }
        public string LinkedToStepUID { get; set; }
    }

    public class WorkflowRejectStep
    {
        public string UID { get; set; }
        public string RejectStepUID { get; set; }
        public string RejectStepName { get; set; }
        public string LinkedToStepUID { get; set; }
    }

    public class WorkflowRecipient
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// A recipient belongs to one template step through TemplateStepUID. It holds its user and
        /// receipt reason as UID strings too.
        /// </summary>
        public string TemplateStepUID { get; set; }
        public string SpfUserUID { get; set; }
        public string ReasonForReceiptUID { get; set; }
        public bool IsResponseRequired { get; set; }
    }

    public class WorkflowStepClass
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string ProcessClassName { get; set; }
        public string StepTypeUID { get; set; }
        public string InfoEmailDefUID { get; set; }
        public string SignOffEmailDefUID { get; set; }
        public string ActionEmailDefUID { get; set; }
        public string ClaimEmailDefUID { get; set; }
        public string OverdueEmailDefUID { get; set; }
        public string RejectEmailDefUID { get; set; }
        /// <summary>
        /// These three flags are nullable, unlike the bool flags of WorkflowTemplate and
        /// WorkflowRecipient. Here null is a third state, separate from false.
        /// </summary>
        public bool? PasswordRequiredForSignoff { get; set; }
        public bool? PreventStepRejection { get; set; }
        public bool? ContinueWithoutUserAcknowledgement { get; set; }
    }

    public class WorkflowStepDefinition
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// A step definition joins a step class and a step application by their UIDs. A template
        /// step in turn refers to the definition through StepDefinitionUID.
        /// </summary>
        public string StepClassUID { get; set; }
        public string StepApplicationUID { get; set; }
        public string PostClassName { get; set; }
    }

    public class WorkflowStepApplication
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string ApplicationExe { get; set; }
        public string ApplicationPath { get; set; }
        public string ApplicationURL { get; set; }
    }

    public class WorkflowEmailDef
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string SubjectText { get; set; }
        public string BodyText { get; set; }
        public string ReplyAddress { get; set; }
    }

    public class WorkflowChecklist
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
    }

    public class WorkflowChecklistItem
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// ChecklistUID links the item to its WorkflowChecklist, the same UID a template step holds
        /// in its own ChecklistUID.
        /// </summary>
        public string ChecklistUID { get; set; }
        public string FileUploadExtension { get; set; }
    }

    /// <summary>
    /// This class and the three after it have only UID, Name and Description, with no link to an
    /// owner.
    /// </summary>
    public class WorkflowTemplateType
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
    }

    public class WorkflowStepType
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
    }

    public class WorkflowTemplateStepStatus
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
    }

    public class WorkflowReceiptReason
    {
        public string UID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
    }
}
