/*
 * Supplies an extension method that turns a DateTimeOffset into a count of UTC ticks, so values
 * taken in different time zones compare on one scale.
 */
using System;
using Cytemex.Analytics.Services.Client.Validators;

namespace Cytemex.Analytics.Services.Client.Extensions
{
    public static class DateTimeOffsetExtensions
    {
        public static long ConvertToUtcTicks(this DateTimeOffset dateTimeOffset)
        {
            Guard.ArgumentNotNull(nameof(dateTimeOffset), dateTimeOffset);
            // Converting to UTC before reading Ticks makes the same instant give the same number
            // whatever its offset: 12:00 at +02:00 and 10:00 at +00:00 yield equal ticks, each
            // tick being 100 nanoseconds.
            return dateTimeOffset.ToUniversalTime().Ticks;
        }
    }
}
