/*
 * Carries a success flag and an error message from database validation.
 */
namespace FoxCentral.Domain
{
    public class DatabaseValidationResult
    {
        public bool Success { get; set; }
        public string Error { get; set; }
    }
}
