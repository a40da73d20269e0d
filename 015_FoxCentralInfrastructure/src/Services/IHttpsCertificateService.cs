using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Infrastructure.Services;

/// <summary>
/// Manages HTTPS certificates: binding them to ports, reading them from stores, and requesting or
/// generating them.
/// </summary>
public interface IHttpsCertificateService
{
    /// <summary>
    /// Takes the same uri form that BindCertificateToPort uses.
    /// </summary>
    void UnbindCertificateFromPort(string uri);
    void BindCertificateToPort(string uri, string certificateThumbprint);
    /// <summary>
    /// The store name is passed in, so the same call can remove the certificate from any local
    /// machine store.
    /// </summary>
    void RemoveCertFromLocalMachineStore(string thumbprint, StoreName storeName);
    X509Certificate2 GetCertificate(string thumbprint);

    //get the machine certificate from Active Directory
    string GetMachineCertificateFromActiveDirectory();

    //find the hosting url used by the certificate
    string ExtractHostingUrl(X509Certificate2 cert);

    //Search for the given value in the certificate information
    bool CertMentionsValue(X509Certificate2 cert, string valueToCheck);

    //Request a new certificate from ADCS
    bool TryRequestCertificateFromADCS(out string newThumbprint);

    //Get the hosting url from the certificate
    bool TryExtractCertificateInformation(X509Certificate2 certificate, out string hostingUrl);

    //Attempt to finds the certificate in the store
    bool TryGetCertificateFromStore(string thumbprint, out X509Certificate2 certificate);

    /// <summary>
    /// Generates a trial HTTPS certificate and returns its thumbprint
    /// </summary>
    string GenerateTrialHttpsCert();

    /// <summary>
    /// Registers the address so the service can listen on it.
    /// </summary>
    void AllowListenerOnAddress(string address);

    IReadOnlyList<CertificateDto> GetCertificates();
    /// <summary>
    /// Turns an X509 certificate into the DTO shape that GetCertificates returns.
    /// </summary>
    CertificateDto MapX509Certificate2ToCertificateDto(X509Certificate2 cert);

    //Check if the DNS in the cert points to the machine
    bool DoesCertHostNameResolveToMachineIP(string certHostName);

    // Check if the port is free and the hostname is valid
    bool IsPortValidAndFree(string hostName, int port);
    /// <summary>
    /// Returns the subject alternative name entry of the certificate as a string.
    /// </summary>
    string GetSubjectAlternativeName(X509Certificate2 cert);
}
