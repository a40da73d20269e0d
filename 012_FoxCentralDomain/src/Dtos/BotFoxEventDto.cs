/*
 * Flat form of a bot event: event id, time, bot id and event type, with no nested objects.
 */
using System;

namespace FoxCentral.Domain.Dtos
{
    public class BotFoxEventDto
    {
        public int BotEventId { get; set; }

        public DateTimeOffset EventTime { get; set; }

        public int BotId { get; set; }

        public BotEventType EventType { get; set; }
    }
}
