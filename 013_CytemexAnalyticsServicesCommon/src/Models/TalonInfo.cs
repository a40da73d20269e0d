using System;

namespace Cytemex.Analytics.Services.Common.Models
{
    /// <summary>
    /// Isolation id and region returned by registration.
    /// </summary>
    public class TalonInfo
    {
        public Guid IsolationId { get; set; }

        public string Region { get; set; }
    }
}
