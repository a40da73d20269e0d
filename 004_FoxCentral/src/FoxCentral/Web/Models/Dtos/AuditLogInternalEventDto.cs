/*
 * Holds an audit event for server-side use with no JSON key mapping: the kind is a domain enum,
 * the bot role is nullable, and an IP address and username come with it.
 */
using FoxCentral.Domain;

namespace FoxCentral.Web.Models.Dtos
{
    public class AuditLogInternalEventDto
    {
        public AuditLogEventKind AuditLogKind { get; set; }

        public string DetailOne { get; set; }

        public string DetailTwo { get; set; }

        public string IpAddress { get; set; }

        public string Username { get; set; }

        public BotRoleType? BotRole { get; set; }
    }
}
