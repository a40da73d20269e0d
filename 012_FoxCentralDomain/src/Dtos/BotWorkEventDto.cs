/*
 * Flat form of a work event for a bot: event id, time, bot id and work event type.
 */
using System;

namespace FoxCentral.Domain.Dtos
{
    public class BotWorkEventDto
    {
        public int BotEventId { get; set; }

        public DateTimeOffset EventTime { get; set; }

        public int BotId { get; set; }

        public WorkEventType EventType { get; set; }
    }
}
