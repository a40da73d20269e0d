/*
 * Categorizes audit log entries, numbered from Information at 0 to SignIn at 14.
 */
namespace FoxCentral.Domain
{
    public enum AuditLogEventType
    {
        Information,
        Configuration,
        Error,
        Alert,
        Warning,
        Unknown,
        Security,
        Admin,
        Activity,
        LicenseEnforcement,
        Create,
        Update,
        Delete,
        View,
        SignIn,
        /// <summary>
        /// Shares value 0 with Information.
        /// </summary>
        Informational = Information,
        
    }
}
