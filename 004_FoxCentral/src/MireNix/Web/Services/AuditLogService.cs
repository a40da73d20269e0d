/*
 * Stores audit log events and exports them. Events sent by clients or raised inside the
 * application are mapped to one entity type and saved immediately. Old events are purged according
 * to the retention period kept in application state, and the whole log can be downloaded as CSV
 * text. Each purge then records its own result as a new internal note event.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.AuditLogEvents;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Web.Mappers;
using FoxCentral.Web.Models.Dtos;
using Microsoft.EntityFrameworkCore;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

namespace FoxCentral.Web.Services
{
    public class AuditLogService : IAuditLogService
    {
        private readonly IAuditLogEventMapper auditLogEventMapper;
        private readonly FoxCentralContext dbContext;

        public AuditLogService(IAuditLogEventMapper auditLogEventMapper, FoxCentralContext dbContext)
        {
            this.auditLogEventMapper = auditLogEventMapper ?? throw new ArgumentNullException(nameof(auditLogEventMapper));
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
        }

        public async Task SaveLogEventSentFromClient(AuditLogEventDto auditLogEventDto, string ip, string username)
        {
            // Client events need all three of DTO, IP and username; whitespace-only strings count
            // as missing.
            if(auditLogEventDto == null || string.IsNullOrWhiteSpace(ip) || string.IsNullOrWhiteSpace(username))
            {
                throw new ArgumentException("The input DTO or IP or username was not provided.");
            }

            var auditLogEvent = auditLogEventMapper.Map(auditLogEventDto, ip, username);
            await SaveAuditLogEvent(auditLogEvent);
        }

        public async Task SaveLogEventSentFromInternal(AuditLogInternalEventDto auditLogInternalEventDto)
        {
            // Internal events carry no IP or username and are not validated here.
            var auditLogEvent = auditLogEventMapper.Map(auditLogInternalEventDto);
            await SaveAuditLogEvent(auditLogEvent);
        }

        public async Task PurgeAuditLogEvents(DateTimeOffset currentTime)
        {
            var appState = await dbContext.ApplicationState.FirstOrDefaultAsync();
            // Missing application state or a negative period aborts the purge; zero is valid and
            // turns purging off.
            if(appState == null || appState.AuditLogRetentionPeriod < 0)
            {
                throw new InvalidOperationException("Audit log retention period is not configured properly. Auto purge cannot be performed.");
            }

            IList<AuditLogEvent> toBeDeletedEvents = null;
            var autoPurgeEnabled = appState.AuditLogRetentionPeriod > 0;
            
            if (autoPurgeEnabled)
            {
                // With a period of 30, events matched by the created-before specification for
                // currentTime minus 30 days are removed.
                var referenceDateTime = currentTime.AddDays(-appState.AuditLogRetentionPeriod);
                toBeDeletedEvents = await dbContext.AuditLogEvents
                    .Where(new AuditLogEventCreatedBeforeDateTimeSpecification(referenceDateTime))
                    .ToListAsync();

                // SaveChangesAsync only runs when at least one event matched.
                if (toBeDeletedEvents.Any())
                {
                    dbContext.AuditLogEvents.RemoveRange(toBeDeletedEvents);
                    await dbContext.SaveChangesAsync();
                }
            }

            // The note is written even when purging is off or nothing matched, reading "0 events
            // deleted" in both cases; with 5 removed it reads "5 events deleted".
            var auditLogDto = new AuditLogInternalEventDto()
            {
                AuditLogKind = AuditLogEventKind.Note,
                DetailOne = $"{toBeDeletedEvents?.Count ?? 0} events deleted"
            };

            await SaveLogEventSentFromInternal(auditLogDto);
        }

        public async Task<string> DownloadAuditLog()
        {
            var logs = await dbContext.AuditLogEvents.ToArrayAsync();

            // Feature 10000 with a value that parses to 4 adds a trailing Bot Role column; a
            // missing feature, a non-numeric value or any other number leaves it out.
            var edition = await dbContext.EditionFeatures.FirstOrDefaultAsync(f => (int)f.FeatureId == 10000);
            var isBotRolesEnabled = edition != null && int.TryParse(edition.FeatureValue, out var featureValue) && featureValue == 4;

            //build CSV string
            var stringBuilder = new StringBuilder();
            var header = "Date,Type,Name,Description,Detail One,Detail Two,License Edition,Machine Name,Domain,IP Address,Username,Application Name,Application Version,OS Name,OS Version";
            if (isBotRolesEnabled) header += ",Bot Role";
            stringBuilder.AppendLine(header);
            foreach (var l in logs)
            {
                // Fields go out in the header's order, each passed through EscapeCsvField, with
                // timestamps converted to the server's local time.
                var line = string.Join(",", new object[]
                {
                    l.Timestamp.ToLocalTime(), l.Type, l.Name, l.Description, l.DetailOne, l.DetailTwo, l.LicenseEdition,
                    l.MachineName, l.Domain, l.IpAddress, l.Username, l.ApplicationName, l.ApplicationVersion, l.OsName, l.OsVersion
                }.Select(EscapeCsvField));
                if (isBotRolesEnabled) line = line + "," + EscapeCsvField(l.BotRole);
                stringBuilder.AppendLine(line);
            }

            return stringBuilder.ToString();
        }

        /// <summary>
        /// Text starting with =, +, -, @, tab or carriage return gets a leading apostrophe so
        /// spreadsheets read it as text, not a formula. Text containing a comma, quote or line
        /// break is then wrapped in quotes with inner quotes doubled, so say "hi", ok becomes "say
        /// ""hi"", ok". Null becomes an empty field.
        /// </summary>
        private static string EscapeCsvField(object value)
        {
            var text = value?.ToString() ?? string.Empty;
            if (text.Length > 0 && "=+-@\t\r".IndexOf(text[0]) >= 0)
                text = "'" + text;
            if (text.IndexOfAny(new[] { ',', '"', '\r', '\n' }) >= 0)
                text = "\"" + text.Replace("\"", "\"\"") + "\"";
            return text;
        }

        private async Task SaveAuditLogEvent(AuditLogEvent auditLogEvent)
        {
            // Each event is saved immediately as its own write, together with any other pending
            // changes on the context.
            dbContext.AuditLogEvents.Add(auditLogEvent);
            await dbContext.SaveChangesAsync();
        }
    }
}
