/*
 * Records one audit log entry: when and what happened, two free detail fields, and the machine,
 * user, license edition and application context it came from.
 */
using System;

namespace FoxCentral.Domain
{
    public class AuditLogEvent
    {
        public int Id { get; set; }

        public DateTimeOffset Timestamp { get; set; }

        public AuditLogEventType Type { get; set; }

        public string Name { get; set; }
        
        public string Description { get; set; }

        public string DetailOne { get; set; }
        public string DetailTwo { get; set; }

        public string LicenseEdition { get; set; }

        public string MachineName { get; set; }
        public string Domain { get; set; }
        public string IpAddress { get; set; }
        public string Username { get; set; }

        /// <summary>
        /// Defaults to a dash rather than null, so an entry that never sets a role still carries a
        /// value.
        /// </summary>
        public string BotRole { get; set; } = "-";
        public string ApplicationName { get; set; }
        public string ApplicationVersion { get; set; }
        public string OsName { get; set; }
        public string OsVersion { get; set; }
    }
}
