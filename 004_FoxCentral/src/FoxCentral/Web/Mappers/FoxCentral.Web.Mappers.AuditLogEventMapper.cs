/*
 * Builds AuditLogEvent records from two sources: a DTO sent by a client, with the caller's IP and
 * user name passed in separately, or an internal DTO whose audit kind supplies the type, name and
 * description. Both paths stamp the current UTC time and read the license edition from the product
 * key accessor each time they map. The internal path also fills in a fixed application name and
 * the build version from BuildSettings.
 */
using System;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Mappers
{
    public class AuditLogEventMapper : IAuditLogEventMapper
    {
        private readonly BuildSettings buildSettings;
        private readonly IProductKeyMetadataAccessor productKeyMetadataAccessor;

        public AuditLogEventMapper(BuildSettings buildSettings, IProductKeyMetadataAccessor productKeyMetadataAccessor)
        {
            this.buildSettings = buildSettings ?? throw new ArgumentNullException(nameof(buildSettings));
            this.productKeyMetadataAccessor = productKeyMetadataAccessor ?? 
                                              throw new ArgumentNullException(nameof(productKeyMetadataAccessor));
        }
        
        public AuditLogEvent Map(AuditLogEventDto auditLogEventDto, string ip, string username)
        {
            // Whitespace-only IP or user name counts as missing, and all three cases throw the
            // same ArgumentException.
            if (auditLogEventDto == null || string.IsNullOrWhiteSpace(ip) || string.IsNullOrWhiteSpace(username))
            {
                throw new ArgumentException("The input DTO or IP or username was not provided.");
            }
            
            // The DTO value is cast to the DTO enum and translated arm by arm, so the two enums do
            // not need matching numeric values. Any value without an arm, including an
            // out-of-range number, is recorded as Unknown.
            var auditLogEventType = (Models.Dtos.AuditLogEventType)auditLogEventDto.Type switch
            {
                Models.Dtos.AuditLogEventType.Create => Domain.AuditLogEventType.Create,
                Models.Dtos.AuditLogEventType.Update => Domain.AuditLogEventType.Update,
                Models.Dtos.AuditLogEventType.Delete => Domain.AuditLogEventType.Delete,
                Models.Dtos.AuditLogEventType.View => Domain.AuditLogEventType.View,
                Models.Dtos.AuditLogEventType.SignIn => Domain.AuditLogEventType.SignIn,
                _ => Domain.AuditLogEventType.Unknown
            };

            // LicenseEdition is null when no product key information or edition is available. A
            // null or whitespace bot role is stored as "-".
            return new AuditLogEvent
            {
                Timestamp = DateTimeOffset.UtcNow,
                Type = auditLogEventType,
                Name = auditLogEventDto.Name,
                Description = auditLogEventDto.Description,
                DetailOne = auditLogEventDto.DetailOne,
                DetailTwo = auditLogEventDto.DetailTwo,
                LicenseEdition = productKeyMetadataAccessor.GetProductKeyInformation()?.Edition?.PublicName,
                MachineName = auditLogEventDto.MachineName,
                Domain = auditLogEventDto.Domain,
                IpAddress = ip,
                Username = username,
                ApplicationName = auditLogEventDto.ApplicationName,
                ApplicationVersion = auditLogEventDto.ApplicationVersion,
                OsName = auditLogEventDto.OsName,
                OsVersion = auditLogEventDto.OsVersion,
                BotRole = !string.IsNullOrWhiteSpace(auditLogEventDto.BotRole) ? auditLogEventDto.BotRole : "-"
            };
        }

        public AuditLogEvent Map(AuditLogInternalEventDto auditLogEventDto)
        {
            // Reassigning the parameter lets the null check and the assignment share one
            // expression.
            auditLogEventDto = auditLogEventDto ?? throw new ArgumentNullException(nameof(auditLogEventDto));

            // The audit kind alone decides Type, Name and Description, so the internal DTO only
            // carries the details and the caller identity.
            var auditLogInfo = AuditLogKindInfo.GetAuditLogInfo(auditLogEventDto.AuditLogKind);

            // BotRole becomes "-" when it is null or zero, and otherwise the ToString text of the
            // value. Application name and version describe the server rather than a client.
            return new AuditLogEvent
            {
                Timestamp = DateTimeOffset.UtcNow,
                Type = auditLogInfo.Type,
                Name = auditLogInfo.Name,
                Description = auditLogInfo.Description,
                DetailOne = auditLogEventDto.DetailOne,
                DetailTwo = auditLogEventDto.DetailTwo,
                LicenseEdition = productKeyMetadataAccessor.GetProductKeyInformation()?.Edition?.PublicName,
                IpAddress = auditLogEventDto.IpAddress,
                Username = auditLogEventDto.Username,
                ApplicationName = "RPA Central",
                ApplicationVersion = buildSettings.BuildVersion,
                BotRole = auditLogEventDto.BotRole.HasValue && auditLogEventDto.BotRole.Value != 0
                    ? auditLogEventDto.BotRole.Value.ToString()
                    : "-"
            };
        }
    }
}
