/*
 * Logs one user request: a required FoxEvent and user, the page URL, the client IP address and
 * machine name, the HTTP method, and a load time held as a long.
 */
namespace FoxCentral.Domain
{
    using System.ComponentModel;
    using System.ComponentModel.DataAnnotations;

    public class UserEvent
    {
        public int Id { get; set; }

        [Required]
        public FoxEvent FoxEvent { get; set; }

        [Required]
        public FoxCentralUser User { get; set; }

        [DisplayName("Page url")]
        public string PageUrl { get; set; }

        [DisplayName("User IP address")]
        public string UserIpAddress { get; set; }

        [DisplayName("Machine name")]
        public string UserMachineName { get; set; }

        public long LoadTime { get; set; }

        [DisplayName("Http method")]
        public string HttpMethod { get; set; }
    }
}
