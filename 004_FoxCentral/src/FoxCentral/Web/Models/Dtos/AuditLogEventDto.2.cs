/*
 * Audit event as sent from the client; AuditLogService and the mapper add the IP, username and
 * session on the server.
 */
namespace FoxCentral.Web.Models.Dtos;

public class AuditLogEventDto
{
    public string Category { get; set; } = null!;
    public string EventType { get; set; } = null!;
    public string EventLocation { get; set; } = null!;
    public bool Success { get; set; }
    public string EntityType { get; set; } = null!;
    public string EntityLabel { get; set; } = null!;
    public string? EventData { get; set; }
    public string? Metadata { get; set; }
}
