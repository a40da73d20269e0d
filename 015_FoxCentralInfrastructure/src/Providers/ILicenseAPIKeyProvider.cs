/*
 * Contract to set, read, test for and clear one string key.
 */
namespace FoxCentral.Infrastructure.Providers;

public interface ILicenseAPIKeyProvider
{
    void SetAPIKey(string apiKey);
    string GetAPIKey();
    bool IsSet();
    void Clear();
}
