/*
 * Holds the managed service's name, its start/stop wait timeout in milliseconds, and product and
 * manufacturer names.
 */
namespace MireNix.ServiceManager.Configuration;

public class ServiceManagerConfiguration
{
    public string? ServiceName { get; set; }
    public int ServiceTimeoutMilliseconds { get; set; }
    public string? ProductName { get; set; }
    public string? ManufacturerName { get; set; }
}
