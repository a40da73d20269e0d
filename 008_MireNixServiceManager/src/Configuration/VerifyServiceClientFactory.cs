/*
 * Builds HttpClient instances whose handler sends every server certificate check to
 * ValidateCertificate. That check accepts a certificate only when there are no SSL policy errors,
 * and it logs the reason for any rejection.
 */
using System;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.Configuration;

/// <summary>
/// Class used for connecting via <see cref="HttpClient"/> to service instance.
/// </summary>
public class VerifyServiceClientFactory : IVerifyServiceClientFactory
{
    private readonly ILogger<VerifyServiceClientFactory> logger;
    
    /// <summary>
    /// Create new instance of <see cref="VerifyServiceClientFactory"/>.
    /// </summary>
    /// <param name="loggerFactory">The <see cref="ILoggerFactory"/>.</param>
    public VerifyServiceClientFactory(ILoggerFactory loggerFactory)
    {
        loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
    
        this.logger = loggerFactory.CreateLogger<VerifyServiceClientFactory>();
    }

    /// <summary>
    /// Create new instance of <see cref="HttpClient"/>.
    /// </summary>
    /// <returns>http client.</returns>
    public HttpClient CreateHttpClient()
    {
        // Each call makes a new handler tied to this instance's ValidateCertificate. The caller
        // owns the returned client, and disposing the client also disposes the handler.
        return new HttpClient(new HttpClientHandler
        {
            ServerCertificateCustomValidationCallback = this.ValidateCertificate,
        });
    }
    
    private bool ValidateCertificate(
        HttpRequestMessage request,
        X509Certificate2 certificate,
        X509Chain certificateChain,
        System.Net.Security.SslPolicyErrors sslPolicyErrors)
    {
        // This is the only path that accepts a certificate; any non-empty error set is rejected
        // below.
        if (sslPolicyErrors == System.Net.Security.SslPolicyErrors.None)
        {
            return true;
        }

        string chainError = null;
        // This is an exact match, so chain status details are added only when chain errors are the
        // sole flag. For example, chain errors combined with a name mismatch are logged with just
        // the flag names.
        if (sslPolicyErrors == System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors)
        {
            chainError = string.Concat(
                Environment.NewLine,
                "Chain Error: ",
                string.Join(Environment.NewLine, certificateChain.ChainStatus.Select(s => $"{s.Status}: {s.StatusInformation}")));
        }

        // SslPolicyErrors is a flags enum, so ToString lists combined flags separated by commas.
        this.logger.LogError("SSL Policy Error: " + string.Join(", ", new[] { sslPolicyErrors.ToString() }) + chainError);
        // Rejecting the certificate fails the TLS handshake, so the pending request throws.
        return false;
    }
}
