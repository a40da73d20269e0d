/*
 * Status text for an instance, a read-only list of error strings and a flag for whether output
 * exists.
 */
using System.Collections.Generic;

namespace FoxCentral.Web.Models
{
    public class InstanceStatus
    {
        public string Status { get; set; }
        public IReadOnlyList<string> Errors { get; set; }
        public bool HasOutput { get; set; }
    }
}
