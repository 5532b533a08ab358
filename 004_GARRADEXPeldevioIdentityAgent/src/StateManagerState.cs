namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// The states StateManager moves through; the status form shows the name.
    /// </summary>
    public enum StateManagerState
    {
        LoggedOn,
        LoggedOff,
        SelectRole,
        Passcode,
        Error,
        SmartCardRequested,
        Disconnected,
        Inactive,
        InactiveDisconnected
    }
}
