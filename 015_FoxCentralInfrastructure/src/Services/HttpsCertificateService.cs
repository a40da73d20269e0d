/*
 * Manages HTTPS certificates for this host and binds them to HTTP.sys. It reads, adds and removes
 * certificates in the machine store, creates a self-signed trial certificate or asks an Active
 * Directory CA for one through a PowerShell script, and runs netsh commands through
 * IProcessService to bind a thumbprint to an ip:port or to register a listen address.
 * GetCertificates turns the personal store into CertificateDto items through
 * MapX509Certificate2ToCertificateDto, which runs ValidateCertificate; that check relies on
 * GetSubjectAlternativeName, GetEnhancedKeyUsages and DoesCertHostNameResolveToMachineIP. Each
 * store operation opens and disposes its own X509Store at MachineStoreLocation, so calls share no
 * store state.
 */
using FoxCentral.Infrastructure.DAL;
using System;
using System.Collections.Generic;
using System.DirectoryServices.ActiveDirectory;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Microsoft.Extensions.Logging;
using Microsoft.AspNetCore.Http;
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain.Constants;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;

namespace FoxCentral.Infrastructure.Services
{
    /// <summary>
    /// Keeps only the logger and the process runner as state, so its methods don't depend on being
    /// called in any particular order.
    /// </summary>
    public class HttpsCertificateService : IHttpsCertificateService
    {
        /// <summary>
        /// The machine's certificate store; off Windows, where a program can't write the machine's
        /// personal store, the current user's (a folder of files) stands in for it.
        /// </summary>
        private static readonly StoreLocation MachineStoreLocation = OperatingSystem.IsWindows() ? StoreLocation.LocalMachine : StoreLocation.CurrentUser;

        private static readonly Regex SafeCommandArgument = new Regex(@"^[0-9A-Za-z.:\[\]%_-]*$", RegexOptions.Compiled);

        /// <summary>
        /// Runs the netsh command lines and the PowerShell script; any failure reaches the calling
        /// method as an exception.
        /// </summary>
        private readonly IProcessService commandHelper;
        private readonly ILogger<HttpsCertificateService> logger;

        /// <summary>
        /// Both dependencies are required; a null for either one throws before any field is set.
        /// </summary>
        public HttpsCertificateService(ILoggerFactory loggerFactory, IProcessService commandHelper)
        {
            _ = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            logger = loggerFactory.CreateLogger<HttpsCertificateService>();
            _ = commandHelper ?? throw new ArgumentNullException(nameof(commandHelper));
            this.commandHelper = commandHelper;
        }

        /// <summary>
        /// Best effort: an unsafe address is logged and ignored, and a failing netsh call is logged
        /// at information level rather than thrown.
        /// </summary>
        public void UnbindCertificateFromPort(string uri)
        {
            if (!IsSafeCommandArgument(uri))
            {
                logger.LogInformation("Could not unbind ssl certificate from port, the address contains invalid characters");
                return;
            }
            // The caller supplies the full ip:port text that netsh expects after ipport=.
            var command = $"netsh http delete sslcert ipport=" + uri;
            try
            {
                commandHelper.ExecuteCommand(command);
            }
            catch (Exception ex)
            {
                logger.LogInformation("Could not unbind ssl certificate from port " + uri + Environment.NewLine + ex.Message);
            }
        }

        /// <summary>
        /// Unlike UnbindCertificateFromPort, this method throws on an unsafe argument and lets any
        /// exception from the command reach the caller.
        /// </summary>
        public void BindCertificateToPort(string uri, string certificateThumbprint)
        {
            logger.LogInformation("Attempting to bind certificate to " + uri);
            if (!IsSafeCommandArgument(uri) || !IsSafeCommandArgument(certificateThumbprint))
            {
                throw new ArgumentException("The address or the certificate thumbprint contains invalid characters.");
            }
            // Every binding this class creates is tagged with this fixed application id.
            const string appID = "{9412ee86-c21b-4eb8-bd89-f650fbf44931}";
            var command = $"netsh http add sslcert ipport={uri} certhash={certificateThumbprint} appid=\"{appID}\"";
            commandHelper.ExecuteCommand(command);
        }

        /// <summary>
        /// Rejects anything that IPAddress.TryParse can't read, logs it as an error and returns; a
        /// failing command is logged as a warning and not thrown.
        /// </summary>
        public void AllowListenerOnAddress(string address)
        {
            if (!IPAddress.TryParse(address, out var ip))
            {
                logger.LogError($"{address} is not a valid ip address");
                return;
            }
            try
            {
                logger.LogInformation($"Allowing HttpSys to listen on {ip}");
                // The parsed address is formatted back to text, so only a well-formed IPv4 or IPv6
                // literal reaches the command line.
                var listenerQuery = $"netsh http add iplisten ipaddress={ip}";
                commandHelper.ExecuteCommand(listenerQuery);
            }
            catch (Exception ex)
            {
                logger.LogWarning("error occured while ensuring listener for http.sys: " + ex);
            }
        }

        /// <summary>
        /// Removes every certificate that matches the thumbprint, expired ones included because
        /// validOnly is false. The log line is written even when nothing matched.
        /// </summary>
        public void RemoveCertFromLocalMachineStore(string thumbprint, StoreName storeName)
        {
            using (var store = new X509Store(storeName, MachineStoreLocation))
            {
                store.Open(OpenFlags.ReadWrite);
                var foundCerts = store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, validOnly: false);
                foreach (var foundCert in foundCerts)
                {
                    store.Remove(foundCert);
                }
                logger.LogInformation("certificate removed from store: localmachine/" + storeName.ToString());
            }
        }

        /// <summary>
        /// Searches the trusted root store first and then the personal store. Returns null when
        /// neither store holds the thumbprint.
        /// </summary>
        public X509Certificate2 GetCertificate(string thumbprint)
        {
            if (TryGetCertificateByStore(thumbprint, StoreName.Root, out var cert))
            {
                return cert;
            }
            // if it was not in the trusted root store we now check personal store
            TryGetCertificateByStore(thumbprint, StoreName.My, out cert);
            return cert;
        }

        /// <summary>
        /// Takes a snapshot of the personal store's thumbprints, runs the request script, then
        /// takes a second snapshot and compares the two. Returns null when the script throws.
        /// </summary>
        public string GetMachineCertificateFromActiveDirectory()
        {
            var thumbprints = GetAllThumbprintsInStore(StoreName.My);
            try
            {
                commandHelper.ExecutePowershellScriptFile("RequestActiveDirectoryCertificate.ps1", null);
            }
            catch (Exception ex)
            {
                logger.LogError("There was an error requesting a certificate from the Active Directory CA: " + ex.Message);
                return null;
            }
            var newThumbprints = GetAllThumbprintsInStore(StoreName.My);
            // Picks the first thumbprint missing from the earlier snapshot. If the script added
            // several certificates, which one is returned follows the HashSet enumeration order.
            // Returns null if no certificate was added.
            var newThumbprint = newThumbprints.FirstOrDefault(thumbprint => !thumbprints.Contains(thumbprint));

            if (newThumbprint == null)
            {
                logger.LogDebug("Did not find a new certificate when requesting from CA");
            }
            else
            {
                logger.LogDebug("Found new certificate after requesting cert from AD: " + newThumbprint);
            }
            return newThumbprint;
        }

        /// <summary>
        /// Tries the subject DNS name, then the first SAN DNS name, then the URL name, and returns
        /// the first one that forms a valid absolute https URI.
        /// </summary>
        public string ExtractHostingUrl(X509Certificate2 cert)
        {
            var domain = cert.GetNameInfo(X509NameType.DnsName, false);
            var domainFromSan = cert.GetNameInfo(X509NameType.DnsFromAlternativeName, false);
            var urlName = cert.GetNameInfo(X509NameType.UrlName, false);

            if (Uri.TryCreate("https://" + domain, UriKind.Absolute, out _))
            {
                return domain;
            }
            if (Uri.TryCreate("https://" + domainFromSan, UriKind.Absolute, out _))
            {
                return domainFromSan;
            }
            if (Uri.TryCreate("https://" + urlName, UriKind.Absolute, out _))
            {
                return urlName;
            }
            return null; // no valid hosting domain
        }

        /// <summary>
        /// Ordinal, case-sensitive substring test on the three names. With machine name SRV1, a DNS
        /// name srv1.corp.local does not match.
        /// </summary>
        public bool CertMentionsValue(X509Certificate2 cert, string valueToCheck)
        {
            var domain = cert.GetNameInfo(X509NameType.DnsName, false);
            var domainFromSan = cert.GetNameInfo(X509NameType.DnsFromAlternativeName, false);
            var urlName = cert.GetNameInfo(X509NameType.UrlName, false);

            return domain.Contains(valueToCheck) || domainFromSan.Contains(valueToCheck) || urlName.Contains(valueToCheck);
        }

        /// <summary>
        /// Succeeds only when a certificate was added to the personal store during the request.
        /// </summary>
        public bool TryRequestCertificateFromADCS(out string newThumbprint)
        {
            newThumbprint = GetMachineCertificateFromActiveDirectory();
            return !string.IsNullOrEmpty(newThumbprint);
        }

        /// <summary>
        /// Succeeds when ExtractHostingUrl found a name that forms a valid URI.
        /// </summary>
        public bool TryExtractCertificateInformation(X509Certificate2 certificate, out string hostingUrl)
        {
            hostingUrl = ExtractHostingUrl(certificate);
            return hostingUrl != null;
        }

        /// <summary>
        /// Uses the same root-then-personal search order as GetCertificate.
        /// </summary>
        public bool TryGetCertificateFromStore(string thumbprint, out X509Certificate2 certificate)
        {
            // Logic to search the certificate store(s) for a given thumbprint.
            certificate = GetCertificate(thumbprint);
            return certificate != null;
        }

        /// <summary>
        /// Adding the certificate to both the personal store and the root store makes it usable for
        /// binding and trusted on this machine. The returned thumbprint is the value
        /// BindCertificateToPort expects.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public string GenerateTrialHttpsCert()
        {
            var cert = GenerateSelfSignedCert();
            AddCertToLocalMachineStore(cert, StoreName.My);
            AddCertToLocalMachineStore(cert, StoreName.Root);
            return cert.Thumbprint;
        }

        /// <summary>
        /// Builds three groups from the personal store and leaves out any certificate whose chosen
        /// name is localhost.
        /// </summary>
        public IReadOnlyList<CertificateDto> GetCertificates()
        {
            List<CertificateDto> certs = new List<CertificateDto>();
            HashSet<string> thumbprints = new HashSet<string>(); // To avoid duplicates
            List<CertificateDto> machineSpecificCerts = new List<CertificateDto>();
            List<CertificateDto> machineNameCerts = new List<CertificateDto>();
            List<CertificateDto> otherCerts = new List<CertificateDto>();

            // Process all certificates in the local machine store
            using (var store = new X509Store(StoreName.My, MachineStoreLocation))
            {
                store.Open(OpenFlags.ReadOnly);

                // First, handle certificates that are tied to the current machine (e.g., "Machine" template)
                foreach (var cert in store.Certificates.Find(X509FindType.FindByTemplateName, "Machine", true))
                {
                    var subjectAlternativeName = GetSubjectAlternativeName(cert);
                    if (!subjectAlternativeName.Equals("localhost", StringComparison.OrdinalIgnoreCase))
                    {
                        machineSpecificCerts.Add(MapX509Certificate2ToCertificateDto(cert));
                        thumbprints.Add(cert.Thumbprint);
                    }
                }

                // Then handle other certificates
                foreach (var cert in store.Certificates)
                {
                    var subjectAlternativeName = GetSubjectAlternativeName(cert);
                    // A certificate already placed by the template pass is skipped here, so it
                    // appears only once and keeps its earlier position in the list.
                    if (!thumbprints.Add(cert.Thumbprint))
                        continue; // Skip if already seen
                    if (!subjectAlternativeName.Equals("localhost", StringComparison.OrdinalIgnoreCase))
                    {
                        var certDto = MapX509Certificate2ToCertificateDto(cert);
                        // Certificates whose names contain the machine name, by the case-sensitive
                        // rule in CertMentionsValue, go last.
                        if (!CertMentionsValue(cert, Environment.MachineName))
                        {
                            otherCerts.Add(certDto);
                        }
                        else
                        {
                            machineNameCerts.Add(certDto);
                        }
                    }
                }
            }

            // Final order: template certificates, then the other certificates, then those that
            // mention the machine name.
            certs.AddRange(machineSpecificCerts);
            certs.AddRange(otherCerts);
            certs.AddRange(machineNameCerts);
            return certs;
        }


        /// <summary>
        /// Fills IsValid and ValidationErrors by running the full ValidateCertificate, which does
        /// DNS lookups and a domain query for every certificate that is mapped.
        /// </summary>
        public CertificateDto MapX509Certificate2ToCertificateDto(X509Certificate2 cert)
        {
            cert = cert ?? throw new ArgumentNullException(nameof(cert));
            var isValid = ValidateCertificate(cert, out List<string> validationErrors);
            return new CertificateDto
            {
                Thumbprint = cert.Thumbprint,
                SubjectAlternativeName = GetSubjectAlternativeName(cert),
                IsValid = isValid,
                FriendlyName = cert.FriendlyName,
                ValidFrom = cert.NotBefore,
                ValidTo = cert.NotAfter,
                Issuer = cert.Issuer,
                EnhancedKeyUsage = GetEnhancedKeyUsages(cert),
                ValidationErrors = validationErrors
            };
        }

        /// <summary>
        /// Returns the friendly names of the first EKU extension. A certificate with no EKU
        /// extension yields the single entry No EKU found, which ValidateCertificate then reports
        /// as missing Server Authentication.
        /// </summary>
        private List<string> GetEnhancedKeyUsages(X509Certificate2 cert)
        {
            var enhancedKeyUsageExtension = cert.Extensions.OfType<X509EnhancedKeyUsageExtension>().FirstOrDefault();
            if (enhancedKeyUsageExtension != null)
            {
                return enhancedKeyUsageExtension.EnhancedKeyUsages.OfType<Oid>().Select(oid => oid.FriendlyName).ToList();
            }
            else
            {
                return new List<string> { "No EKU found" };
            }
        }

        /// <summary>
        /// Returns false for empty input, for a name that can't be resolved and for a failed lookup
        /// of this host's own addresses.
        /// </summary>
        public bool DoesCertHostNameResolveToMachineIP(string certHostName)
        {
            if (string.IsNullOrWhiteSpace(certHostName))
                return false;

            // A name containing * is accepted without any DNS lookup.
            if (certHostName.Contains('*'))
                return true; // wildcard cert

            IPAddress[] certHostIps;
            try
            {
                certHostIps = Dns.GetHostAddresses(certHostName);
            }
            catch (Exception) // this throws if host not found
            {
                logger.LogError($"Host {certHostName} is unknown.");
                return false;
            }
            if (certHostIps == null)
            {
                logger.LogError("Failed to get IPs from cert host.");
                return false;
            }

            IPAddress[] localIps;
            try
            {
                localIps = Dns.GetHostAddresses(Dns.GetHostName());
            }
            catch (Exception)
            {
                logger.LogError("Failed to get IPs of current machine.");
                return false;
            }
            if (localIps == null)
            {
                logger.LogError("Failed to get IPs of current machine.");
                return false;
            }

            foreach (var ip in certHostIps) // returns if there is a match
            {
                // One matching address is enough. Loopback and IPv6 link-local addresses count as
                // local, so localhost, which resolves to a loopback address, returns true.
                if (IPAddress.IsLoopback(ip) || ip.IsIPv6LinkLocal == true || localIps.Any(x => x.Equals(ip)))
                    return true;
            }

            return false; // if it has gotten to this point then there are no matching ip
        }

        /// <summary>
        /// Returns true when a listener can be started and then stopped on the host's address and
        /// port; any exception, including a port already in use, gives false.
        /// </summary>
        public bool IsPortValidAndFree(string hostName, int port)
        {
            if (string.IsNullOrWhiteSpace(hostName))
                return false;

            // Certificates.DefaultPort is always allowed; any other port must lie between
            // Certificates.OverflowPortMin and 65535.
            if (port != Certificates.DefaultPort && (port < Certificates.OverflowPortMin || port > 65535))
                return false;

            try
            {
                // Only the first address that the host name resolves to is tested.
                var listener = new TcpListener(Dns.GetHostAddresses(hostName)[0], port);
                listener.Start();
                listener.Stop();
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Tries the subject DNS name, then the SAN DNS name, then the URL name, and returns the
        /// first one that is not empty. When all three are empty, the last (empty) result is
        /// returned.
        /// </summary>
        public string GetSubjectAlternativeName(X509Certificate2 cert)
        {
            cert = cert ?? throw new ArgumentNullException(nameof(cert));

            string sanDnsName = string.Empty;

            sanDnsName = cert.GetNameInfo(X509NameType.DnsName, false);
            if (!string.IsNullOrEmpty(sanDnsName))
                return sanDnsName;

            sanDnsName = cert.GetNameInfo(X509NameType.DnsFromAlternativeName, false);
            if (!string.IsNullOrEmpty(sanDnsName))
                return sanDnsName;

            sanDnsName = cert.GetNameInfo(X509NameType.UrlName, false);
            return sanDnsName;
        }

        /// <summary>
        /// Opens the store for writing, so this needs rights to change that store.
        /// </summary>
        private void AddCertToLocalMachineStore(X509Certificate2 cert, StoreName storeName)
        {
            using (var store = new X509Store(storeName, MachineStoreLocation))
            {
                store.Open(OpenFlags.ReadWrite);
                store.Add(cert);
                logger.LogDebug("certificate added to store: localmachine/" + storeName.ToString());
            }
        }

        /// <summary>
        /// Returns the first certificate that matches the thumbprint, whether or not it is valid.
        /// </summary>
        private bool TryGetCertificateByStore(string thumbprint, StoreName storeName, out X509Certificate2 cert)
        {
            cert = null;
            using (var store = new X509Store(storeName, MachineStoreLocation))
            {
                store.Open(OpenFlags.ReadOnly);
                var foundCerts = store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, validOnly: false);
                if (foundCerts.Any())
                {
                    cert = foundCerts[0];
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Snapshot used by GetMachineCertificateFromActiveDirectory to spot a newly added
        /// certificate.
        /// </summary>
        private HashSet<string> GetAllThumbprintsInStore(StoreName storeName)
        {
            var thumbprints = new HashSet<string>();
            using (var store = new X509Store(storeName, MachineStoreLocation))
            {
                store.Open(OpenFlags.ReadOnly);
                foreach (var cert in store.Certificates)
                {
                    thumbprints.Add(cert.Thumbprint);
                }
            }
            return thumbprints;
        }

        /// <summary>
        /// Produces a certificate with CN=localhost whose SAN lists both loopback addresses,
        /// localhost and the machine name, so it can serve local and machine-name requests.
        /// </summary>
        [SupportedOSPlatform("windows")]
        private X509Certificate2 GenerateSelfSignedCert()
        {
            // A random GUID serves as the password for the PFX round trip below.
            var password = Guid.NewGuid().ToString();

            var sanBuilder = new SubjectAlternativeNameBuilder();
            sanBuilder.AddIpAddress(IPAddress.Loopback);
            sanBuilder.AddIpAddress(IPAddress.IPv6Loopback);
            sanBuilder.AddDnsName("localhost");
            sanBuilder.AddDnsName(Environment.MachineName);

            var distinguishedName = new X500DistinguishedName("CN=localhost");

            using (var rsa = RSA.Create(2048))
            {
                var request = new CertificateRequest(distinguishedName, rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
                request.CertificateExtensions.Add(new X509KeyUsageExtension(X509KeyUsageFlags.DataEncipherment | X509KeyUsageFlags.KeyEncipherment | X509KeyUsageFlags.DigitalSignature, false));
                // ValidateCertificate later requires an EKU whose friendly name is Server
                // Authentication.
                request.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension(new OidCollection { new Oid("1.3.6.1.5.5.7.3.1"), new Oid("1.3.6.1.5.5.7.3.2") }, false));
                request.CertificateExtensions.Add(sanBuilder.Build());

                // Backdated one day so that the NotBefore check passes immediately; the
                // certificate stays valid for 3650 days.
                var selfSigned = request.CreateSelfSigned(new DateTimeOffset(DateTime.UtcNow.AddDays(-1)), new DateTimeOffset(DateTime.UtcNow.AddDays(3650)));
                // The friendly name carries the same random GUID that is used as the PFX password.
                selfSigned.FriendlyName = "RPACentralTrial-" + password;

                // Re-importing the PFX with MachineKeySet and PersistKeySet keeps the private key
                // after the RSA object is disposed, so the stored certificate still has its key
                // when it is bound.
                var certificate = new X509Certificate2(selfSigned.Export(X509ContentType.Pfx, password), password, X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.Exportable | X509KeyStorageFlags.PersistKeySet);

                logger.LogDebug("Trial cert generated");
                logger.LogDebug($"subjectName: {certificate.SubjectName}");
                logger.LogDebug("friendlyName: " + certificate.FriendlyName);
                logger.LogDebug("thumbprint " + certificate.Thumbprint);
                logger.LogDebug("issuer: " + certificate.Issuer);
                return certificate;
            }
        }

        /// <summary>
        /// Runs every check and collects all of the failures instead of stopping at the first one.
        /// Returns true only when the list is empty.
        /// </summary>
        public bool ValidateCertificate(X509Certificate2 cert, out List<string> validationErrors)
        {
            validationErrors = new List<string>();
            cert = cert ?? throw new ArgumentNullException(nameof(cert));

            // Local time is compared against NotBefore and NotAfter.
            DateTime now = DateTime.Now;
            if (!cert.HasPrivateKey)
            {
                validationErrors.Add("Certificate does not contain a private key.");
            }

            if (cert.NotBefore > now)
            {
                validationErrors.Add($"Certificate is not valid before {cert.NotBefore}.");
            }

            if (cert.NotAfter <= now)
            {
                validationErrors.Add($"Certificate has expired on {cert.NotAfter}.");
            }

            var enhancedKeyUsages = GetEnhancedKeyUsages(cert);
            // The EKU check matches the friendly name and ignores case.
            if (!enhancedKeyUsages.Contains("Server Authentication", StringComparer.OrdinalIgnoreCase))
            {
                validationErrors.Add("Enhanced Key Usage does not contain 'Server Authentication'.");
            }

            string sanDnsName = GetSubjectAlternativeName(cert);
            if (string.IsNullOrWhiteSpace(sanDnsName))
            {
                validationErrors.Add("Subject Alternative Name (SAN) is missing.");
            }
            else
            {
                string expectedFqdn;
                try
                {
                    // On a domain-joined machine, the SAN must equal the machine name and the
                    // domain name joined by a dot, compared without regard to case.
                    var domainName = System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain().Name;
                    expectedFqdn = $"{Environment.MachineName}.{domainName}";

                    if (!string.Equals(sanDnsName, expectedFqdn, StringComparison.OrdinalIgnoreCase))
                    {
                        validationErrors.Add($"SAN DNS Name '{sanDnsName}' does not match local machine name '{expectedFqdn}'.");
                    }
                }
                catch (System.DirectoryServices.ActiveDirectory.ActiveDirectoryObjectNotFoundException)
                {
                    expectedFqdn = $"{Environment.MachineName}";
                    // This note is added as an error, so a certificate checked on a machine
                    // outside a domain is always reported as not valid.
                    validationErrors.Add("Machine is not joined to a domain. Matching SAN against hostname only.");
                }
                catch (Exception ex)
                {
                    // Handle any other exceptions that GetComputerDomain might throw.
                    expectedFqdn = $"{Environment.MachineName}";
                    validationErrors.Add("Failed to resolve FQDN. Error: " + ex.Message + ". Matching SAN against hostname only.");
                }
            }

            // The DNS check runs even when the SAN is empty; DoesCertHostNameResolveToMachineIP
            // then returns false and this error is added as well.
            if (!DoesCertHostNameResolveToMachineIP(GetSubjectAlternativeName(cert)))
            {
                validationErrors.Add($"SAN DNS Name '{GetSubjectAlternativeName(cert)}' does not resolve to this machine's IP addresses.");
            }

            return validationErrors.Count == 0; // Returns true if there are no validation errors.
        }

        /// <summary>
        /// A null value passes this check; any other value must match SafeCommandArgument in full.
        /// </summary>
        private static bool IsSafeCommandArgument(string value)
        {
            return value == null || SafeCommandArgument.IsMatch(value);
        }

    }
}
