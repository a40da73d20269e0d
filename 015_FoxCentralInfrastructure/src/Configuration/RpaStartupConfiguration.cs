/*
 * Holds service hosting settings and derives a host string and an https origin from the URL and
 * port.
 */
namespace FoxCentral.Infrastructure.Configuration
{
public class RpaStartupConfiguration
    {
        public string ServiceIpAddress { get; set; }
        /// <summary>
        /// -1 marks an unset port, which GetHost replaces with 443.
        /// </summary>
        public int ServicePort { get; set; } = -1;
        public string HttpsCertificateThumbprint { get; set; }
        public string ServiceUrl { get; set; }

        public string GetHost()
        {
            if(string.IsNullOrWhiteSpace(ServiceUrl))
            {
                return null;
            }

            // For example, ServiceUrl "example" with port -1 gives "example:443", and with port
            // 8080 gives "example:8080".
            return ServiceUrl + ":" + (ServicePort == -1 ? "443" : ServicePort.ToString());
        }

        public string GetOrigin() 
        { 
            string host = GetHost();
            // Returns null when the URL is blank, since GetHost does too.
            return string.IsNullOrWhiteSpace(host) ? null : "https://" + host; 
        }
    }
}
