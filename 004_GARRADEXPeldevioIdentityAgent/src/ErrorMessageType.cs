namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// Chooses the title of the expiry dialog.
    /// </summary>
    public enum ErrorMessageType
    {
        Expiry,
        General
    }
}
