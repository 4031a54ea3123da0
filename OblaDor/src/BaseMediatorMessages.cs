namespace OblaDor
{
    /// <summary>
    /// SolletixUiMvvmAutomation BaseMediator enum messages
    /// </summary>
    public enum BaseMediatorMessages
    {
        /// <summary>
        /// The state is changed
        /// </summary>
        OnVisualStateChange
    }
}
