/*
 * Caches a certificate string by certificate type, together with the DateTime of its last sync.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace FoxCentral.Domain
{
    public class CertificateCache
    {
        public int Id { get; set; }

        public string Certificate { get; set; }

        public DateTime LastSync { get; set; }

        public CertificateType CertificateType { get; set; }
    }
}
