/*
 * A status update request reduced to the time it was made, with its offset.
 */
using System;

namespace FoxCentral.Integration.Models {
    public class StatusUpdateRequest
    {
        public DateTimeOffset RequestTime { get; set; }
    }
}
