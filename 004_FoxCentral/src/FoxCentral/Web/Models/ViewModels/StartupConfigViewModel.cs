/*
 * Form model for startup configuration: a certificate thumbprint and a hosting URL, each with a
 * display label.
 */
using System.ComponentModel;

namespace FoxCentral.Web.Models.ViewModels
{
    public class StartupConfigViewModel
    {
        [DisplayName("Thumbprint")]
        public string Thumbprint { get; set; }

        [DisplayName("Hosting url")]
        public string HostingUrl { get; set; }
    }
}
