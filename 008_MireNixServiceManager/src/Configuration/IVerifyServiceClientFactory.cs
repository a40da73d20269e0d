using System.Net.Http;

namespace MireNix.ServiceManager.Configuration;

/// <summary>
/// Interface for creating service clients.
/// </summary>
public interface IVerifyServiceClientFactory
{
    /// <summary>
    /// Create new instance of <see cref="HttpClient"/>.
    /// </summary>
    /// <returns>http client.</returns>
    HttpClient CreateHttpClient();
}
