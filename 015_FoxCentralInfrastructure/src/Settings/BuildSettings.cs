/*
 * Holds the build version string read from the BuildSettings configuration section.
 */
namespace FoxCentral.Infrastructure.Settings;

public class BuildSettings
{
    public string BuildVersion { get; set; }
}
