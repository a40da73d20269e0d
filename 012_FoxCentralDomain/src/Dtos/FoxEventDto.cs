/*
 * Shared event record of id, timestamp and optional message, used by the other event DTOs.
 */
using System;

namespace FoxCentral.Domain.Dtos
{
    public class FoxEventDto
    {
        public int Id { get; set; }

        public DateTimeOffset EventTime { get; set; }

        public string Message { get; set; }

        /// <summary>
        /// Stamps the event with DateTimeOffset.Now, which is local time with its offset. Id stays
        /// 0 and Message defaults to null.
        /// </summary>
        public static FoxEventDto Now(string message = null)
        {
            return new FoxEventDto {EventTime = DateTimeOffset.Now, Message = message};
        }
    }
}
