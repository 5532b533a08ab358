using GARRADEX.SpineClient;
using GARRADEX.SpineClient.Structures;

namespace GARRADEX.PeldevioIdentityAgent {
    /// <summary>
    /// Class to temporarily store details that might be required if a job
    /// selection is asked for.
    /// </summary>
    class JobSelectDetails
    {
        /// <summary>
        /// Plain public fields with no behaviour; each stays null until assigned.
        /// </summary>
        public ValidateResponse validateResponse;
        public BackgroundValidateResponse totalResponse;
        public AuthNTicket ticket;
    }
}
