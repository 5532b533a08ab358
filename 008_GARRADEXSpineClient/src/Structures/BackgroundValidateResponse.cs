/*
 * Pairs a ValidateResponse with a training-mode flag.
 */
namespace GARRADEX.SpineClient.Structures
{
    public class BackgroundValidateResponse
    {
        public ValidateResponse ValidateResponse { get; set; }

        public bool TrainingMode { get; set; }
    }
}
