/*
 * Carries a certificate thumbprint, host name and port, serialized by Newtonsoft.Json under the
 * camelCase keys thumbprint, hostName and port.
 */
using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos
{
    public class BindCertArgumentsDto
    {
        [JsonProperty("thumbprint")]
        public string Thumbprint { get; set; }

        [JsonProperty("hostName")]
        public string HostName { get; set; }

        [JsonProperty("port")]
        public int Port { get; set; }
    }
}
