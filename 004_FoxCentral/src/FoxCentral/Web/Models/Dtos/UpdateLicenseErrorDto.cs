namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Update license has an error message
    /// </summary>
    public class UpdateLicenseErrorDto
    {
        public string ErrorMessage { get; set; }

        /// <summary>
        /// ErrorType classifies the failure so callers need not parse ErrorMessage.
        /// </summary>
        public UpdateLicenseErrorType ErrorType { get; set; }
    }
}
