using GARRADEX.SpineClient.Structures;

namespace GARRADEX.SpineClient
{
    /// <summary>
    /// Calls run Activate, Authenticate, then SetRole, and LogOff ends the session. Token bytes
    /// must be protected for the current user, as in ValidateResponse.EncryptedSsoTicket.
    /// </summary>
    public interface IAuthN
    {
        ActivateResponse Activate();

        ValidateResponse Authenticate(string authUrl, string challenge, string signature, string uid, string response);

        /// <summary>
        /// Sets the users role on SSP/IAS. This is the last step in the authentication process, 
        /// if it completes OK then the SSP session should have been fully established and ready for use.
        /// </summary>
        SetRoleResponse SetRole(byte[] token, JobRole role, bool trainingMode);

        LogoutResponse LogOff(byte[] token, string uid);
    }
}
