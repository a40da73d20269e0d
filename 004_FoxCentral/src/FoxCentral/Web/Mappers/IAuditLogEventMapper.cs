/*
 * Turns client audit DTOs, along with the caller's IP and username, or internal audit DTOs into
 * AuditLogEvent entities.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Mappers;

public interface IAuditLogEventMapper
{
    AuditLogEvent Map(AuditLogEventDto auditLogEventDto, string ip, string username);
    AuditLogEvent Map(AuditLogInternalEventDto auditLogInternalEventDto);
}
