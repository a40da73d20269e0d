/*
 * Decodes a licensing API certificate's base64 Encoded field into an X509Certificate2, using the
 * credential's password when a credential is given.
 */
using FoxCentral.Infrastructure.DTOs.LicenseApi.EncryptionCertificates;
using System;
using System.Net;
using X509Certificate = System.Security.Cryptography.X509Certificates.X509Certificate2;
using X509KeyStorageFlags = System.Security.Cryptography.X509Certificates.X509KeyStorageFlags;

namespace FoxCentral.Infrastructure.Mappers
{
    public class EncryptionCertificateToX509CertificateMapper : IEncryptionCertificateMapper<EncryptionCertificate, X509Certificate>
    {
        public X509Certificate Map(EncryptionCertificate source,
                                    NetworkCredential credential = null)
        {
            // Both branches use the same flags: the key goes to the machine key store, stays
            // exportable and is persisted. Without a credential, a null SecureString password is
            // passed. Invalid base64 makes Convert.FromBase64String throw a FormatException before
            // any certificate is built.
            return credential == null 
                    ? new X509Certificate(Convert.FromBase64String(source.Encoded),
                                            (System.Security.SecureString)null, 
                                            X509KeyStorageFlags.MachineKeySet | 
                                            X509KeyStorageFlags.Exportable | 
                                            X509KeyStorageFlags.PersistKeySet) : 
                
                new X509Certificate(Convert.FromBase64String(source.Encoded),
                                            credential.SecurePassword,
                                            X509KeyStorageFlags.MachineKeySet |
                                            X509KeyStorageFlags.Exportable |
                                            X509KeyStorageFlags.PersistKeySet);
        }
    }
}
