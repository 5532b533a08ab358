namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// The dialog telling of an expiry or a sign-on error, offering an update when not forced.
    /// </summary>
    public interface ISmartCardExpiry : IForm
    {
        ErrorMessageType MessageType { set; }
        bool MustUpdate { set; }
        string Detail { set; }
    }
}
