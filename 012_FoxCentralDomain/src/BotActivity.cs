/*
 * Tracks when a bot was first and last seen; the constructor reads the clock once, so both start
 * at the same UTC instant.
 */
using System;

namespace FoxCentral.Domain
{
    public class BotActivity
    {
        public BotActivity()
        {
            var connectionDate = DateTimeOffset.UtcNow;
            FirstSeen = connectionDate;
            LastSeen = connectionDate;
        }

        public int Id { get; set; }
        public DateTimeOffset FirstSeen { get; set; }
        public DateTimeOffset LastSeen { get; set; }

        public int BotId { get; set; }
        public Bot Bot { get; set; }
    }
}
