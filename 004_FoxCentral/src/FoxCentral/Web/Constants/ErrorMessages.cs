/*
 * User-facing error messages for domain, user, certificate, license and schedule failures.
 */
namespace FoxCentral.Web.Constants
{
    public class ErrorMessages
    {
        /// <summary>
        /// Same text as DatasetValidationMessages.Unknown.
        /// </summary>
        public const string Default = "An unknown error has occurred.";
        public const string ActiveDirectoryObjectNotFound = "You must be connected to a domain to use Cytemex RPA Central.";
        public const string DuplicateUserAlreadyExists = "A duplicate user already exists in RPA Central";
	    /// <summary>
	    /// Contains an HTML anchor, so it needs HTML rendering. Plain text shows the raw tag.
	    /// </summary>
	    public const string CertificateBindingFailed = "The configured certificate was invalid for binding RPA Central https traffic. Please select a different, valid, certificate. For more information, please see the certificate documentation <a href='https://help.example/en-us/rpa/Central/Licenses.htm#HTTPS_certificate_configuration'>here</a>.";
        public const string LicenseDeactivationFailed = "A connection error occur and your license was not deactivated. Please try again. If this issue persists, contact Cytemex support.";
		public const string LicenseUpdateFailed = "A connection error occured when updating your license key. Please try again. If this issue persists, contact Cytemex support.";
	    /// <summary>
	    /// Describes the case where both the update and the revert to the previous license failed.
	    /// </summary>
	    public const string LicenseUpdateAndRevertFailed = "Your previous license was deactivated and a connection error occured when updating your key. Please enter it again. If this issue persists, contact Cytemex support.";
	    public const string LicenseKeyInvalid = "The license key is invalid.";
        public const string LicenseKeyAlreadyUsedOrExpired = "This license key is already in use or has expired.";
        public const string BotflowConfigurationError = "Error with configuration";
        /// <summary>
        /// These two messages are for botflow schedule validation: a start that is not in the
        /// future, and an end date before the start.
        /// </summary>
        public const string BotflowScheduleConfigurationStartDateError = "Scheduled start must occur in the future. Update start date, start time or time zone.";
        public const string BotflowScheduleConfigurationEndDateError = "End date cannot be before the start date.";
    }
}
