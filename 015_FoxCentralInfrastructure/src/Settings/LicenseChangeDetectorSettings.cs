/*
 * Holds the license change detector period in milliseconds, bound from configuration.
 */
namespace FoxCentral.Infrastructure.Settings;

public class LicenseChangeDetectorSettings
{
    public int MillisecondPeriod { get; set; }
}
