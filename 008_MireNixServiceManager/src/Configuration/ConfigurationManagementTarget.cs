/*
 * Pairs a settings file path with a path into that file's content.
 */
namespace MireNix.ServiceManager.Configuration;
public class ConfigurationManagementTarget
{
    public string? SettingsFilePath { get; set; }
    public string? ConfigurationObjectPath { get; set; }
}
