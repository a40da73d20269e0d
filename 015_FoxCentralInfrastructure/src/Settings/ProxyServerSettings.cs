/*
 * Holds a proxy address and a nullable local-bypass flag that defaults to false.
 */
namespace FoxCentral.Infrastructure.Settings;

public class ProxyServerSettings
{
    public string Address { get; set; }
    
    public bool? BypassProxyOnLocal { get; set; } = false;
}
