/*
 * Flattens a certificate into the strings a certificate list shows. Validity dates use the pattern
 * "d MMM yyyy": a day without a leading zero, an abbreviated month name in the current culture and
 * a four-digit year, with the time of day dropped.
 */
using System.Security.Cryptography.X509Certificates;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers;

/// <summary>
/// Handler to map an X509Certificate2 instance to an X509CertificateViewModel instance.
/// </summary>
public class X509ToViewModelMapper : IMapper<X509Certificate2, X509CertificateViewModel>
{
    public X509CertificateViewModel Map(X509Certificate2 inputDto)
    {
        return new X509CertificateViewModel
        {
            FriendlyName = inputDto.FriendlyName,
            Subject = inputDto.Subject,
            Thumbprint = inputDto.Thumbprint,
            NotBefore = inputDto.NotBefore.ToString("d MMM yyyy"),
            NotAfter = inputDto.NotAfter.ToString("d MMM yyyy")
        };
    }
}
