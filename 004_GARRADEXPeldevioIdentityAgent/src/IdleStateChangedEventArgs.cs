namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// Event Args to be supplied when the idle state changes.
    /// </summary>
    public class IdleStateChangedEventArgs
    {
        /// <summary>
        /// Not derived from EventArgs; the state is fixed at construction.
        /// </summary>
        public IdleStateChangedEventArgs(bool newState)
        {
            NewIdleState = newState;
        }

        /// <summary>
        /// Gets whether the new idle state is true or false
        /// </summary>
        public bool NewIdleState { get; private set; }
    }
}
