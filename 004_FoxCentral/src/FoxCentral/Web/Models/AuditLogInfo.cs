/*
 * Plain data for one audit log entry: a name, an AuditLogEventType and a free-text description.
 */
using FoxCentral.Domain;
using System;

namespace FoxCentral.Web.Models
{
    public class AuditLogInfo
    {
        public string Name { get; set; }
        public AuditLogEventType Type { get; set; }
        public string Description { get; set; }
    }
}
