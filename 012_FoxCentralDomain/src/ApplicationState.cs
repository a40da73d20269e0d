/*
 * Stores application-wide settings in one record, with the audit log retention period starting
 * from a constant held in ApplicationStates.
 */
using System.ComponentModel;
using FoxCentral.Domain.Constants;

namespace FoxCentral.Domain
{
    public class ApplicationState
    {
        public int Id { get; set; }
        public int LicenseEditionId { get; set; }
        [DefaultValue(false)]
        public bool UpdatedBotflowName { get; set; }
        public bool UseApplicationName { get; set; }
        public int StartupFlags { get; set; }
        public int AuditLogRetentionPeriod { get; set; } = ApplicationStates.DefaultAuditLogRetentionPeriod;
    }
}
