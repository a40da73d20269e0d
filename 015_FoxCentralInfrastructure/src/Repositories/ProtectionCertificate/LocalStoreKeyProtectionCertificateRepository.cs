/*
 * Reads, adds and removes certificates in the Root certificate store, using the local machine's
 * store on Windows and the current user's store elsewhere. Each call opens its own store handle,
 * which is disposed when the call ends.
 */
using FoxCentral.Infrastructure.Extensions;
using FoxCentral.Infrastructure.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;

namespace FoxCentral.Infrastructure.Repositories.ProtectionCertificate;

public class LocalStoreKeyProtectionCertificateRepository : ILocalKeyProtectionCertificateRepository
{
    private const StoreName CertStore = StoreName.Root;
    // Off Windows the current user's store (a folder of files) stands in for the machine's.
    private static readonly StoreLocation CertStoreLocation = OperatingSystem.IsWindows() ? StoreLocation.LocalMachine : StoreLocation.CurrentUser;

    public Task<ProtectionCertificates> GetCertificates()
    {
        using X509Store store = new X509Store(CertStore, CertStoreLocation);
        store.Open(OpenFlags.ReadOnly);
        // Matching is by subject name with validOnly false, so expired or untrusted certificates
        // are returned too. Only KeyUnprotectCertificates is filled; KeyProtectCertificate stays
        // unset.
        var keyUnprotectCertCollection = store.Certificates.Find(X509FindType.FindBySubjectName, "kpk.certificates.example", false);
        var protectionCertificates = new ProtectionCertificates
        {
            KeyUnprotectCertificates = keyUnprotectCertCollection.AsIEnumerable().ToList()
        };
        return Task.FromResult(protectionCertificates);
    }

    public void RemoveCertificates(IList<X509Certificate2> certificates)
    {
        using X509Store store = new X509Store(CertStore, CertStoreLocation);
        // OpenExistingOnly makes the call fail when the store does not already exist instead of
        // creating it.
        store.Open(OpenFlags.ReadWrite | OpenFlags.OpenExistingOnly);
        var removeCertificates = new X509Certificate2Collection(certificates.ToArray());
        store.RemoveRange(removeCertificates);
        store.Close();
    }

    public void AddCertificates(params X509Certificate2[] certsToAdd)
    {
        // params lets a caller pass a single certificate; a null array is rejected before the
        // store is opened.
        if (certsToAdd is null)
            throw new ArgumentNullException(nameof(certsToAdd));

        using X509Store store = new X509Store(CertStore, CertStoreLocation);
        store.Open(OpenFlags.ReadWrite | OpenFlags.OpenExistingOnly);
        var addCertificateToStore = new X509Certificate2Collection(certsToAdd.ToArray());
        store.AddRange(addCertificateToStore);
        store.Close();
    }
}
