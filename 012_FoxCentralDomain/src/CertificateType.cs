/*
 * Distinguishes protect and unprotect certificates, values 0 and 1; the short names are aliases.
 */
namespace FoxCentral.Domain
{
    public enum CertificateType
    {
        KeyProtectCertificate,
        KeyUnprotectCertificate,
        KeyProtect = KeyProtectCertificate,
        KeyUnprotect = KeyUnprotectCertificate,
    }
}
