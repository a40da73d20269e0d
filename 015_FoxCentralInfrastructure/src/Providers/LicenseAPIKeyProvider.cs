/*
 * Holds a license API key in memory and copies it to the local computer's credential store,
 * loading it once when constructed. Setting or clearing the key updates both places.
 */
using CredentialManagement;

namespace FoxCentral.Infrastructure.Providers;

public class LicenseAPIKeyProvider : ILicenseAPIKeyProvider
{
    private string _apiKey;

    public LicenseAPIKeyProvider()
    {
        try
        {
            using (var credential = CreateCredential())
            {
                credential.Load();
                _apiKey = credential.Password;
            }
        }
        catch (Exception ex)
        {
            // Any load failure makes construction fail with a plain Exception that keeps only the
            // inner message.
            throw new Exception($"Failed to load API key from credential store. Error: {ex.Message}.");
        }
    }

    private Credential CreateCredential()
    {
        return new Credential
        {
            Target = "Cytemex.RPA.RPACentral.LicenseApiKey",
            Username = "LicenseApiKey",
            PersistanceType = PersistanceType.LocalComputer
        };
    }

    public void SetAPIKey(string apiKey)
    {
        // The memory copy changes before Save runs, so GetAPIKey returns the new key even if
        // saving throws.
        _apiKey = apiKey;
        using (var credential = CreateCredential())
        {
            credential.Password = apiKey;
            credential.Save();
        }
    }

    public string GetAPIKey()
    {
        return _apiKey;
    }

    public bool IsSet()
    {
        // A null key and the empty string left by Clear both count as unset.
        return !string.IsNullOrEmpty(_apiKey);
    }

    public void Clear()
    {
        _apiKey = string.Empty;
        using (var credential = CreateCredential())
        {
            credential.Delete();
        }
    }
}
