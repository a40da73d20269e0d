/*
 * Maps the licensing API certificate set into ProtectionCertificates by running each certificate
 * through an injected single-certificate mapper with the same optional credentials. The
 * key-protect certificate is required, while the list of unprotect certificates is optional.
 */
using FoxCentral.Infrastructure.DTOs.LicenseApi.EncryptionCertificates;
using FoxCentral.Infrastructure.Models;
using System;
using System.Linq;
using System.Net;
using EncryptionCertificate = FoxCentral.Infrastructure.DTOs.LicenseApi.EncryptionCertificates.EncryptionCertificate;

namespace FoxCentral.Infrastructure.Mappers
{
    public class EncryptionCertificatesMapper : IEncryptionCertificateMapper<EncryptionCertificates, ProtectionCertificates>
    {
        private readonly IEncryptionCertificateMapper<EncryptionCertificate, System.Security.Cryptography.X509Certificates.X509Certificate2> certificatesMapper;

        public EncryptionCertificatesMapper(IEncryptionCertificateMapper<EncryptionCertificate, System.Security.Cryptography.X509Certificates.X509Certificate2> certificatesMapper)
        {
            this.certificatesMapper = certificatesMapper;
        }

        public ProtectionCertificates Map(EncryptionCertificates source, NetworkCredential credentials = null)
        {
            // Covers both a null source and a source with no key-protect certificate, and either
            // case throws an ArgumentException before any mapping happens.
            if (source?.KeyProtectCertificate == null)
            {
                throw new ArgumentException("Encryption certificate protection key cannot be null");
            }

            return new ProtectionCertificates()
            {
                KeyProtectCertificate = certificatesMapper.Map(source.KeyProtectCertificate, credentials),
                KeyUnprotectCertificates = source.KeyUnprotectCertificates?.Select(c => certificatesMapper.Map(c, credentials)).ToList()
            };
        }
    }
}
