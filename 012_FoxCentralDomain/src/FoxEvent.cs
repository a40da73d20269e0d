/*
 * Holds an event timestamp and message; Now builds one stamped with the current UTC time and an
 * optional message that defaults to null.
 */
using System;
using System.ComponentModel;

namespace FoxCentral.Domain
{
    public class FoxEvent
    {
        public int Id { get; set; }

        [DisplayName("Event time")]
        public DateTimeOffset EventTime { get; set; }

        [DisplayName("Message")]
        public string Message { get; set; }

        public static FoxEvent Now(string message = null)
        {
            return new FoxEvent { EventTime = DateTimeOffset.UtcNow, Message = message };
        }
    }
}
