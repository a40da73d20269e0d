/*
 * Holds one integer constant, 120, named as the default audit log retention period.
 */
namespace FoxCentral.Domain.Constants
{
    public class ApplicationStates
    {
        public const int DefaultAuditLogRetentionPeriod = 120;
    }
}
