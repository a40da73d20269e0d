using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;

namespace FoxCentral.Infrastructure.Models
{
    /// <summary>
    /// Represents the set of certificates that will be used to protect data at rest per the Azure security requirement.
    /// There will be one certificate to use for protecting symmetric encryption key (via RSA) and zero or more certificates
    /// that can be used for unprotecting (decrypting) the symmetric key.  
    /// </summary>
    /// <remarks>
    /// This is used primarily to include an expired certificate, which is normal during the process of renewing certs.  
    /// Once all of the data encrypted with the expired cert is decrypted and re-encrypted with the replacement cert,
    /// the expired certificate should be removed.
    /// </remarks>
    public class ProtectionCertificates
    {
        /// <summary>
        /// Gets or sets the cert that will be used to protect the key used by symmetric encryption.
        /// </summary>
        public X509Certificate2 KeyProtectCertificate { get; set; }

        /// <summary>
        /// Gets or sets the set of certificates that can be used to unprotect (decrypt) the key.
        /// This will typically contain just the KeyProtectCertificate, but can contain other certs.
        /// </summary>
        public IList<X509Certificate2> KeyUnprotectCertificates { get; set; }
    }
}
