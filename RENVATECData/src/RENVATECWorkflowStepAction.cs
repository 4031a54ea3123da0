/*
 * Holds an integer action type, its text and an enabled flag, with no behaviour.
 */
namespace RENVATEC.Data
{
    public class RENVATECWorkflowStepAction
    {
        public int ActionType
        {
            get;
            set;
        }
        public string ActionText
        {
            get;
            set;
        }
        public bool Enabled
        {
            get;
            set;
        }
        public RENVATECWorkflowStepAction()
        {
        }
    }
}
