/*
 * Holds the job instantiator period in milliseconds, bound from configuration by SettingsModule.
 */
namespace FoxCentral.Infrastructure.Settings;

public class JobInstantiatorSettings
{
    public int MillisecondPeriod { get; set; }
}
