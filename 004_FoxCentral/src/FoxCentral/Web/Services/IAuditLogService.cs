/*
 * Saves client and internal audit events, purges old events relative to a given time, and
 * downloads the log.
 */
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Services;

public interface IAuditLogService
{
    Task SaveLogEventSentFromClient(AuditLogEventDto auditLogEventDto, string ip, string username);
    Task SaveLogEventSentFromInternal(AuditLogInternalEventDto auditLogInternalEventDto);
    Task PurgeAuditLogEvents(DateTimeOffset currentTime);
    Task<string> DownloadAuditLog();
}
