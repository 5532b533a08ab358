namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// The last error, shown on the status form.
    /// </summary>
    public class ErrorDetails
    {
        public string ErrorMessage { get; set; }
    }
}
