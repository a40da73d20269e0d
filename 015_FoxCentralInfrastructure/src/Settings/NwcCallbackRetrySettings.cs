/*
 * Holds a retry count and a millisecond period for callback retries, bound from configuration.
 */
namespace FoxCentral.Infrastructure.Settings;

public class NwcCallbackRetrySettings
{
    public int MaxRetryCount { get; set; }
    public int MillisecondPeriod { get; set; }
}
