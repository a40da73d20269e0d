/*
 * Display model for a certificate that keeps every field as text, including the validity bounds,
 * so their format is set by whoever fills them. Each field renders as "---" in display templates
 * when it is null.
 */
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;

namespace FoxCentral.Web.Models.ViewModels
{
    public class X509CertificateViewModel
    {
        [DisplayName("Thumbprint")]
        [DisplayFormat(NullDisplayText = "---")]
        public string Thumbprint { get; set; }

        [DisplayName("Friendly name")]
        [DisplayFormat(NullDisplayText = "---")]
        public string FriendlyName { get; set; }

        [DisplayName("Subject")]
        [DisplayFormat(NullDisplayText = "---")]
        public string Subject { get; set; }

        [DisplayName("Valid from")]
        [DisplayFormat(NullDisplayText = "---")]
        public string NotBefore { get; set; }

        [DisplayName("Valid until")]
        [DisplayFormat(NullDisplayText = "---")]
        public string NotAfter { get; set; }
    }
}
