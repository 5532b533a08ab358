namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// The tray icon's states.
    /// </summary>
    public enum SystemTrayIcon
    {
        Connected,
        NotConnected,
        Error
    }
}
