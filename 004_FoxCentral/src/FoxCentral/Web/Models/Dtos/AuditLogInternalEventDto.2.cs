/*
 * Audit event raised inside the server, carrying its own username and IP.
 */
using FoxCentral.Domain;

namespace FoxCentral.Web.Models.Dtos;

public class AuditLogInternalEventDto
{
    public string Category { get; set; } = null!;
    public string EventType { get; set; } = null!;
    public string EventLocation { get; set; } = null!;
    public string Username { get; set; } = null!;
    public bool Success { get; set; }
    public string EntityType { get; set; } = null!;
    public string EntityLabel { get; set; } = null!;
    public string? EventData { get; set; }
    public string? Metadata { get; set; }
    public string Ip { get; set; } = null!;
    /// <summary>
    /// Defaults to the shared host name constant until it is set.
    /// </summary>
    public string HostName { get; set; } = AuditLogEvent.AUDITLOG_HOST_NAME_DEFAULT;
    /// <summary>
    /// Stays Guid.Empty until a caller supplies a correlation id.
    /// </summary>
    public Guid CorrelationId { get; set; } = Guid.Empty;
}
